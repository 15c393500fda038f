// Stand-in for Telerik.Web.UI.GridDataItem: a row bound to one data item.
namespace Telerik.Web.UI
{
    public partial class GridDataItem : GridEditableItem
    {
        public GridDataItem(GridTableView ownerTableView, int itemIndex, GridItemType itemType)
            : base(ownerTableView, itemIndex, itemType)
        {
        }
    }
}
