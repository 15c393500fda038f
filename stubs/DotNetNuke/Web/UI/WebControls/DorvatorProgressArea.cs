// Stand-in for the platform's progress area: the Telerik progress area stand-in under the platform's name.
using Telerik.Web.UI;

namespace DotNetNuke.Web.UI.WebControls
{
    public partial class DorvatorProgressArea : RadProgressArea
    {
    }
}
