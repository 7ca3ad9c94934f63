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

    /// <summary>
    /// Puts the items in the order the comparison gives and raises one reset.
    /// </summary>
    public void Sort(Comparison<T> comparison)
    {
        var sorted = this.ToList();
        sorted.Sort(comparison);
        ReplaceAll(sorted);
    }

    /// <summary>
    /// Puts the items in the order of the key (stable) and raises one reset.
    /// </summary>
    public void Sort<TKey>(Func<T, TKey> keySelector)
    {
        ReplaceAll(this.OrderBy(keySelector).ToList());
    }

    private void ReplaceAll(List<T> items)
    {
        var raise = RaiseListChangedEvents;
        RaiseListChangedEvents = false;
        try
        {
            ClearItems();
            foreach (var item in items)
                Add(item);
        }
        finally
        {
            RaiseListChangedEvents = raise;
        }
        ResetBindings();
    }
}
