// Stand-in for DevExpress.XtraBars.Docking2010.Views.QueryControlEventHandler (DevExpress): the handler of QueryControl.
namespace DevExpress.XtraBars.Docking2010.Views
{
    public delegate void QueryControlEventHandler(object sender, QueryControlEventArgs e);
}
