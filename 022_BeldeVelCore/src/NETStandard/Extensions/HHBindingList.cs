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
        myOriginalList.AddRange(list);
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
        myRebuilding = true;
        try
        {
            ClearItems();
            foreach (var item in items)
                Add(item);
        }
        finally
        {
            myRebuilding = false;
            RaiseListChangedEvents = raise;
        }
        ResetBindings();
    }

    private readonly List<T> myOriginalList = new List<T>();
    private bool myRebuilding;

    /// <summary>
    /// Every item of the list, those the filter hides included.
    /// </summary>
    public List<T> OriginalList => myOriginalList;

    /// <summary>
    /// Shows only the items the predicate accepts (of all items, hidden ones included) and raises one reset.
    /// </summary>
    public void ApplyFilter(Func<T, bool> predicate)
    {
        ReplaceAll(myOriginalList.Where(predicate).ToList());
    }

    /// <summary>
    /// Puts the items in the order the comparer gives and raises one reset.
    /// </summary>
    public void Sort(IComparer<T> comparer)
    {
        Sort(comparer.Compare);
    }

    protected override void InsertItem(int index, T item)
    {
        if (!myRebuilding)
        {
            var originalIndex = index < Count ? myOriginalList.IndexOf(this[index]) : myOriginalList.Count;
            myOriginalList.Insert(originalIndex < 0 ? myOriginalList.Count : originalIndex, item);
        }
        base.InsertItem(index, item);
    }

    protected override void SetItem(int index, T item)
    {
        if (!myRebuilding)
        {
            var originalIndex = myOriginalList.IndexOf(this[index]);
            if (originalIndex >= 0) myOriginalList[originalIndex] = item;
        }
        base.SetItem(index, item);
    }

    protected override void RemoveItem(int index)
    {
        if (!myRebuilding) myOriginalList.Remove(this[index]);
        base.RemoveItem(index);
    }

    protected override void ClearItems()
    {
        if (!myRebuilding) myOriginalList.Clear();
        base.ClearItems();
    }
}
