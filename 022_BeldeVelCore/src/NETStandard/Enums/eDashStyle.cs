namespace BeldeVel.Core.NETStandard.Enums
{
    /// <summary>
    /// Line dash style of a chart series; the first five follow System.Drawing.Drawing2D.DashStyle's numbers.
    /// </summary>
    public enum eDashStyle
    {
        Solid = 0,
        Dash = 1,
        Dot = 2,
        DashDot = 3,
        DashDotDot = 4,
        DashDash,
        DashStyleSolid,
        None,
        Unknown2,
        eDS_Solid,
    }
}
