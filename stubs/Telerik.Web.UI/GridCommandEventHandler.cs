// Stand-in for Telerik.Web.UI.GridCommandEventHandler.
namespace Telerik.Web.UI
{
    public delegate void GridCommandEventHandler(object sender, GridCommandEventArgs e);
}
