// Stand-in for DevExpress.Utils.DefaultBoolean (DevExpress): a three-state option, Default meaning "the control's own choice".
namespace DevExpress.Utils
{
    public enum DefaultBoolean
    {
        True = 0,
        False = 1,
        Default = 2,
    }
}
