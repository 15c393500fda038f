// Stand-in for the platform's progress manager: the Telerik progress manager stand-in under the platform's name.
using Telerik.Web.UI;

namespace DotNetNuke.Web.UI.WebControls
{
    public partial class DorvatorProgressManager : RadProgressManager
    {
    }
}
