// Stand-in for the platform's collection of navigation nodes.
using System.Collections.Generic;

namespace DotNetNuke.UI.WebControls
{
    public partial class DORVATORNodeCollection : List<DORVATORNode>
    {
    }
}
