// Stand-in for DevExpress.XtraBars.Docking2010.Views.IBaseDocumentDefaultProperties (DevExpress): what a view lets its
// documents do (close, float, pin). The stand-in's tabs never close or float.
namespace DevExpress.XtraBars.Docking2010.Views
{
    public class BaseDocumentDefaultProperties
    {
        public bool AllowClose { get; set; } = true;
        public bool AllowFloat { get; set; } = true;
        public bool AllowFloatOnDoubleClick { get; set; } = true;
        public bool ShowPinButton { get; set; } = true;
    }
}
