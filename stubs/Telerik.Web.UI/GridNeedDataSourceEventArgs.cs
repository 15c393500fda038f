// Stand-in for Telerik.Web.UI.GridNeedDataSourceEventArgs.
using System;

namespace Telerik.Web.UI
{
    public partial class GridNeedDataSourceEventArgs : EventArgs
    {
        public GridNeedDataSourceEventArgs(GridRebindReason rebindReason)
        {
            RebindReason = rebindReason;
        }

        public GridRebindReason RebindReason { get; private set; }
    }
}
