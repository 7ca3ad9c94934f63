namespace BeldeVel.Core.WinForms.UpDownItemManagement
{
    /// <summary>
    /// Layout of the elements of an UpDownRemovableParameterManager, in pixels.
    /// </summary>
    public class UpDownRemovableParameterOptions
    {
        public int WidthPerElements { get; set; }

        public int HeightPerElement { get; set; }

        public int SpacingBetweenElements { get; set; }

        public eUpDownRemovableParameterParentControlSizeOptions UpDownRemovableParameterParentControlSizeOptions { get; set; }
    }
}
