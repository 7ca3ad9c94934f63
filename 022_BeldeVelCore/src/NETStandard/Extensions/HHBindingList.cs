using System.ComponentModel;

namespace BeldeVel.Core.NETStandard.Extensions;

/// <summary>
/// A binding list with range operations that raise one reset instead of a change per item.
/// </summary>
public class HHBindingList<T> : BindingList<T>
{
    public HHBindingList()
    {
    }

    public HHBindingList(IList<T> list) : base(list)
    {
    }

    public void AddRange(IEnumerable<T> items)
    {
        InsertRange(Count, items);
    }

    public void InsertRange(int index, IEnumerable<T> items)
    {
        var raise = RaiseListChangedEvents;
        RaiseListChangedEvents = false;
        try
        {
            foreach (var item in items.ToList())
                Insert(index++, item);
        }
        finally
        {
            RaiseListChangedEvents = raise;
        }
        ResetBindings();
    }
}
