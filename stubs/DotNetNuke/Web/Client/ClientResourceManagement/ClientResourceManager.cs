// Stand-in for the platform's client resource manager: script and style sheet files registered once on the page.
using System.Web.UI;
using System.Web.UI.HtmlControls;

namespace DotNetNuke.Web.Client.ClientResourceManagement
{
    public partial class ClientResourceManager
    {
        public static void RegisterScript(Page page, string filePath)
        {
            // Scripts render in call order; the platform's manager passes them to the Client
            // Dependency Framework, which orders them by priority.
            page.ClientScript.RegisterClientScriptInclude(typeof(ClientResourceManager), filePath.ToLowerInvariant(), page.ResolveUrl(filePath));
        }

        public static void RegisterStyleSheet(Page page, string filePath)
        {
            var key = "css:" + filePath.ToLowerInvariant();
            if (page.Items.Contains(key))
            {
                return;
            }
            page.Items[key] = true;
            if (page.Header != null)
            {
                var link = new HtmlLink { Href = page.ResolveUrl(filePath) };
                link.Attributes["rel"] = "stylesheet";
                link.Attributes["type"] = "text/css";
                page.Header.Controls.Add(link);
            }
            else
            {
                page.ClientScript.RegisterClientScriptBlock(typeof(ClientResourceManager), key, "<link rel=\"stylesheet\" type=\"text/css\" href=\"" + page.ResolveUrl(filePath) + "\" />", false);
            }
        }
    }
}
