// Stand-in for Telerik.Web.UI.GridItemEventArgs: the row being created or bound.
using System;

namespace Telerik.Web.UI
{
    public partial class GridItemEventArgs : EventArgs
    {
        public GridItemEventArgs(GridItem item)
        {
            Item = item;
        }

        public GridItem Item { get; private set; }
    }
}
