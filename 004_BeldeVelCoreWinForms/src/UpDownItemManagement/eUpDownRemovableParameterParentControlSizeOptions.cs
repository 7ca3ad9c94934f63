namespace BeldeVel.Core.WinForms.UpDownItemManagement
{
    /// <summary>
    /// How the elements and the control holding them are sized.
    /// </summary>
    public enum eUpDownRemovableParameterParentControlSizeOptions
    {
        /// <summary>Each element gets WidthPerElements x HeightPerElement; the parent keeps its size.</summary>
        SpecifiedSize,
        /// <summary>Each element gets HeightPerElement and the parent's width; the parent keeps its size.</summary>
        FixedHeight,
        /// <summary>Each element gets WidthPerElements x HeightPerElement; the parent's height follows the elements.</summary>
        AdjustSizeDependingOnElements
    }
}
