<%@ WebHandler Language="C#" Class="CommerceScripts" %>
// The store's client script: its settings (portal, module, handler addresses) and the store's functions;
// with isadmin=true also the control panel's functions.
using System.IO;
using System.Web;

public class CommerceScripts : IHttpHandler
{
    public bool IsReusable { get { return true; } }

    public void ProcessRequest(HttpContext context)
    {
        string root = VirtualPathUtility.ToAbsolute("~/DesktopModules/DrameTra/Commerce/");
        int portalId, moduleId;
        int.TryParse(context.Request.QueryString["PortalId"], out portalId);
        int.TryParse(context.Request.QueryString["ModuleId"], out moduleId);
        context.Response.ContentType = "text/javascript";
        context.Response.Write("var apcfg = {portalId:" + portalId + ",moduleId:" + moduleId + ",root:'" + root + "'};\n");
        context.Response.Write(File.ReadAllText(context.Server.MapPath("~/DesktopModules/DrameTra/Commerce/scripts/store.js")));
        if (context.Request.QueryString["isadmin"] == "true")
        {
            context.Response.Write(File.ReadAllText(context.Server.MapPath("~/DesktopModules/DrameTra/Commerce/scripts/admin.js")));
        }
    }
}
