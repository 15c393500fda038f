// Stand-in for the platform's command button: a link button with the platform's look.
using System.Web.UI.WebControls;

namespace DotNetNuke.UI.WebControls
{
    public partial class CommandButton : LinkButton
    {
        public CommandButton()
        {
            CssClass = "CommandButton";
        }
    }
}
