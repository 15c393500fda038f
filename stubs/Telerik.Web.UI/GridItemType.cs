// Stand-in for Telerik.Web.UI.GridItemType: the kind of a grid row.
namespace Telerik.Web.UI
{
    public enum GridItemType
    {
        Header,
        Item,
        AlternatingItem,
        Pager
    }
}
