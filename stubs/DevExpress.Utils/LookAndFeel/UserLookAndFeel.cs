// Stand-in for DevExpress.LookAndFeel.UserLookAndFeel (DevExpress): the look settings (skin name) that controls share.
namespace DevExpress.LookAndFeel
{
    public class UserLookAndFeel
    {
        public static UserLookAndFeel Default { get; } = new UserLookAndFeel();

        public string SkinName { get; set; } = "DevExpress Style";
    }
}
