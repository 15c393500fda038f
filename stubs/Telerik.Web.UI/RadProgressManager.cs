// Stand-in for Telerik.Web.UI.RadProgressManager: the page's progress manager (nothing to render here).
using System.Web.UI.WebControls;

namespace Telerik.Web.UI
{
    public partial class RadProgressManager : WebControl
    {
    }
}
