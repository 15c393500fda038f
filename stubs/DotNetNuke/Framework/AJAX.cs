// Stand-in for the platform's AJAX helper: the page's ScriptManager.
using System.Web;
using System.Web.UI;

namespace DotNetNuke.Framework
{
    public partial class AJAX
    {
        public static bool IsInstalled()
        {
            return true;
        }

        public static void RegisterScriptManager()
        {
            var page = HttpContext.Current == null ? null : HttpContext.Current.Handler as Page;
            if (page == null || page.Form == null || ScriptManager.GetCurrent(page) != null) return;
            page.Form.Controls.AddAt(0, new ScriptManager { ID = "ScriptManager", EnablePartialRendering = true });
        }

        public static ScriptManager GetScriptManager(Page objPage)
        {
            // This stub finds any ScriptManager on the page, whatever its ID, while the platform's
            // helper looks one up only by the ID ScriptManager.
            return ScriptManager.GetCurrent(objPage);
        }
    }
}
