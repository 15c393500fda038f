// Stand-in for Telerik.Web.UI.GridItem: one row of the grid (a table row and naming container);
// commands of the controls in it bubble up to the grid as GridCommandEventArgs.
using System;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public partial class GridItem : TableRow, INamingContainer, IDataItemContainer
    {
        public GridItem(GridTableView ownerTableView, int itemIndex, GridItemType itemType)
        {
            OwnerTableView = ownerTableView;
            ItemIndex = itemIndex;
            ItemType = itemType;
        }

        public GridTableView OwnerTableView { get; private set; }

        public int ItemIndex { get; private set; }

        public GridItemType ItemType { get; private set; }

        public object DataItem { get; set; }

        int IDataItemContainer.DataItemIndex
        {
            get { return ItemIndex; }
        }

        int IDataItemContainer.DisplayIndex
        {
            get { return ItemIndex; }
        }

        protected override bool OnBubbleEvent(object source, EventArgs args)
        {
            var command = args as CommandEventArgs;
            if (command == null)
            {
                return false;
            }
            RaiseBubbleEvent(this, new GridCommandEventArgs(this, source, command));
            return true;
        }
    }
}
