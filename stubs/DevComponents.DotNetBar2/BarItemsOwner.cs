// Part of the DevComponents DotNetBar stand-in (no DotNetBar type): the item that owns a Bar's Items, so that the items can
// reach their bar.
namespace DevComponents.DotNetBar
{
    internal class BarItemsOwner : BaseItem
    {
        public BarItemsOwner(Bar bar) { Bar = bar; }

        public Bar Bar { get; }

        protected internal override void OnSubItemsChanged() => Bar.RecalcLayout();
    }
}
