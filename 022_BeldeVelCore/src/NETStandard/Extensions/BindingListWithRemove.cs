using System.ComponentModel;

namespace BeldeVel.Core.NETStandard.Extensions;

/// <summary>
/// A binding list that announces a removal before it happens: BeforeRemove is raised with
/// ItemDeleted and the item's index while the item is still in the list, which ListChanged's
/// ItemDeleted (raised after the removal) cannot offer.
/// </summary>
public class BindingListWithRemove<T> : HHBindingList<T>
{
    public event ListChangedEventHandler BeforeRemove;

    protected override void RemoveItem(int index)
    {
        BeforeRemove?.Invoke(this, new ListChangedEventArgs(ListChangedType.ItemDeleted, index));
        base.RemoveItem(index);
    }
}
