/*
 * Shows the contents of an HTML file from the module's config folder on the page. Page_Load asks
 * GetFileContent for the text and adds it as a Literal, so whatever the file holds, or an error
 * message, becomes markup in the page output.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Services.Localization;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Security.Permissions;
using System.IO;
using DotNetNuke.Framework;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Profile;
using System.Data.SqlClient;
using Microsoft.ApplicationBlocks.Data;
using DotNetNuke.Services.Installer.Log;
using DotNetNuke.Common.Lists;

namespace DotNetNuke.Professional.Commerce
{
    [CLSCompliant(false)]
    public partial class _default : CommerceModuleBase
    {

        //*********************************************************************
        //
        // CONTROL LOAD
        //
        // Executes when the control is loaded... performs minor one-time procedures.
        // 
        //*********************************************************************
        protected void Page_Load(object sender, EventArgs e)
        {
            Literal l = new Literal();
            // The path is virtual (it starts with ~), so GetFileContent resolves it to a disk path
            // before reading.
            l.Text = GetFileContent("~/DesktopModules/DrameTra/Commerce/config/FirstInstall.htm");
            this.Controls.Add(l);
        }

        private string GetFileContent(string FilePath)
        {
            // MapPath turns the app-relative path into a physical one; a missing file leaves the
            // result empty, so the page adds an empty Literal.
            string resultText = HttpContext.Current.Server.MapPath(FilePath);
            string s = string.Empty;

            System.IO.StreamReader sr = null;
            if (System.IO.File.Exists(resultText))
            {
                try
                {
                    sr = System.IO.File.OpenText(resultText);
                    s = sr.ReadToEnd();
                    sr.Close();
                }
                catch (Exception ex)
                {
                    // A read failure is not rethrown: the exception text is returned and shown on
                    // the page instead of the file.
                    s = ex.Message;
                }
            }

            return s;
        }

    }

}
