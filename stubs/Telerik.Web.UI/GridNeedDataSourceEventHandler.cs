// Stand-in for Telerik.Web.UI.GridNeedDataSourceEventHandler.
namespace Telerik.Web.UI
{
    public delegate void GridNeedDataSourceEventHandler(object sender, GridNeedDataSourceEventArgs e);
}
