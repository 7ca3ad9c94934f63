// Stand-in for DevComponents.DotNetBar.SuperTabControlBox (DevComponents DotNetBar): the menu and close boxes of a SuperTabControl.
namespace DevComponents.DotNetBar
{
    public class SuperTabControlBox : BaseItem
    {
        public BaseItem MenuBox { get; } = new BaseItem { Name = "MenuBox", Visible = false };
        public BaseItem CloseBox { get; } = new BaseItem { Name = "CloseBox", Visible = false };
    }
}
