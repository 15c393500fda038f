// Stand-in for the platform's dual list box event: the values of the items moved (null: none).
using System;
using System.Collections.Generic;

namespace DotNetNuke.UI.WebControls
{
    public partial class DualListBoxEventArgs : EventArgs
    {
        public List<string> Items { get; set; }
    }
}
