// Stand-in for the platform's jQuery helper, part 002: keeps the session alive while an editor is open.
using System.Web.UI;

namespace DotNetNuke.Framework
{
    public partial class jQuery
    {
        public static void KeepAlive(Page page)
        {
            page.ClientScript.RegisterStartupScript(typeof(jQuery), "KeepAlive",
                "setInterval(function () { var x = new XMLHttpRequest(); x.open('GET', '" + page.ResolveUrl("~/Default.aspx") + "?keepalive=1'); x.send(); }, 600000);", true);
        }
    }
}
