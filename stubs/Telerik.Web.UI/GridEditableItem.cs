// Stand-in for Telerik.Web.UI.GridEditableItem: a row whose cells are found by column UniqueName.
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public partial class GridEditableItem : GridItem
    {
        public GridEditableItem(GridTableView ownerTableView, int itemIndex, GridItemType itemType)
            : base(ownerTableView, itemIndex, itemType)
        {
        }

        public TableCell this[string columnUniqueName]
        {
            get { return Cells[OwnerTableView.Columns.FindByUniqueName(columnUniqueName).OrderIndex]; }
        }
    }
}
