// Stand-in for Telerik.Web.UI.GridCommandEventArgs: a command raised by a control inside a grid row.
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public partial class GridCommandEventArgs : CommandEventArgs
    {
        public GridCommandEventArgs(GridItem item, object commandSource, CommandEventArgs originalArgs)
            : base(originalArgs)
        {
            Item = item;
            CommandSource = commandSource;
        }

        public GridItem Item { get; private set; }

        public object CommandSource { get; private set; }
    }
}
