using System.Collections;
using System.ComponentModel;

namespace BrivoVik.WinFormsControls.Scoreboards;

/// <summary>
/// One item of a list property as a column of its own: "Sectors[2]" reads and writes item 2 of the
/// row's Sectors list. AdvBindingList hands these out for each index its rows' lists hold, with the
/// list property's attributes, so the grid shows them like ordinary properties.
/// </summary>
public class ListItemDescriptor : PropertyDescriptor
{
    private readonly PropertyDescriptor myListDescriptor;
    private readonly int myIndex;
    private readonly Type myItemType;

    public ListItemDescriptor(PropertyDescriptor aListDescriptor, int anIndex, Type anItemType, Attribute[] someAttributes)
        : base(aListDescriptor.Name + "[" + anIndex.ToString() + "]", someAttributes)
    {
        myListDescriptor = aListDescriptor;
        myIndex = anIndex;
        myItemType = anItemType;
    }

    public override Type ComponentType => myListDescriptor.ComponentType;

    public override bool IsReadOnly => myListDescriptor.IsReadOnly;

    public override Type PropertyType => myItemType;

    public override bool CanResetValue(object component) => false;

    /// <summary>
    /// Null where the row's list is missing or shorter than the index.
    /// </summary>
    public override object GetValue(object component)
    {
        var list = myListDescriptor.GetValue(component) as IList;
        return list != null && myIndex < list.Count ? list[myIndex] : null;
    }

    public override void ResetValue(object component)
    {
    }

    public override void SetValue(object component, object value)
    {
        var list = myListDescriptor.GetValue(component) as IList;
        if (list != null && myIndex < list.Count)
        {
            list[myIndex] = value;
            OnValueChanged(component, EventArgs.Empty);
        }
    }

    public override bool ShouldSerializeValue(object component) => false;
}
