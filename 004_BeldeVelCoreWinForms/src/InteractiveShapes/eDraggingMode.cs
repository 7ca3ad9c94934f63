namespace BeldeVel.Core.WinForms.InteractiveShapes
{
    /// <summary>
    /// What a drag on an interactive shape changes: its position or its width (session overview),
    /// or the start, the end, the whole span or an end boundary (strategy planner).
    /// </summary>
    public enum eDraggingMode
    {
        None,
        Position,
        Width,
        eStart,
        eTranslate,
        eEnd,
        eBoundaryEnd
    }
}
