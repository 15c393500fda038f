// Stand-in for Telerik.Web.UI.GridItemEventHandler.
namespace Telerik.Web.UI
{
    public delegate void GridItemEventHandler(object sender, GridItemEventArgs e);
}
