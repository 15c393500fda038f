// Stand-in for the platform's help control: shows its help text.
using System.Web.UI.WebControls;

namespace DotNetNuke.UI.UserControls
{
    public partial class Help : Label
    {
    }
}
