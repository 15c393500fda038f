// Stand-in for the platform's ClientAPI, part 014's member: adds a script block to the page once per key.
using System.Web.UI;

namespace DotNetNuke.UI.Utilities
{
    public static partial class ClientAPI
    {
        public static void RegisterClientScriptBlock(Page objPage, string key, string strScript)
        {
            if (objPage != null && !objPage.ClientScript.IsClientScriptBlockRegistered(typeof(ClientAPI), key))
            {
                objPage.ClientScript.RegisterClientScriptBlock(typeof(ClientAPI), key, strScript, false);
            }
        }
    }
}
