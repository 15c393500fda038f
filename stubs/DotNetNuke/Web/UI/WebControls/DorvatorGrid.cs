// Stand-in for the platform's grid control: the Telerik grid stand-in under the platform's name.
using Telerik.Web.UI;

namespace DotNetNuke.Web.UI.WebControls
{
    public partial class DorvatorGrid : RadGrid
    {
    }
}
