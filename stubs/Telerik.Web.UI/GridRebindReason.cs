// Stand-in for Telerik.Web.UI.GridRebindReason: why the grid asks for its data.
namespace Telerik.Web.UI
{
    public enum GridRebindReason
    {
        InitialLoad,
        ExplicitRebind,
        PostBackEvent
    }
}
