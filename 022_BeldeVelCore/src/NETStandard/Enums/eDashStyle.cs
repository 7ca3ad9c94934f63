namespace BeldeVel.Core.NETStandard.Enums
{
    /// <summary>
    /// Line dash style of a chart series; None is 0 and each other value is System.Drawing.Drawing2D.DashStyle's number plus one.
    /// </summary>
    public enum eDashStyle
    {
        None = 0,
        Solid = 1,
        Dash = 2,
        Dot = 3,
        DashDot = 4,
        DashDotDot = 5,
        DashDash = Dash,
        DashStyleSolid = Solid,
        Unknown2 = 2,
        eDS_Solid = Solid,
    }
}
