/*
 * Registers client scripts for the account form: a signup.ashx include keyed by portal, tab and
 * module id, plus two form definitions read from JSON files on disk. Signed-in users get the
 * apreg-auth.json registration definition and anonymous visitors get apreg.json, while the billing
 * definition apbill.json is the same for both. The registration block declares formdefs and the
 * billing block then assigns to it, so the registration block has to be registered first. Each
 * file's text is inserted as-is and must be a valid JavaScript expression.
 */
#region Using Directives

using System;
using System.Web.UI;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Professional.Commerce.Utilities;

#endregion

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// view_account registers the signup and billing form definitions for the account form
    /// </summary>
    public class view_account : CartBase
    {
        #region Variables
        /// <summary>
        /// Public billing fields that Page_Load never assigns.
        /// </summary>
        public string BillingName = string.Empty;
        public string BillingCity = string.Empty;
        public string BillingRegion = string.Empty;
        public string BillingStreet = string.Empty;
        public string BillingCountry = string.Empty;
        public string BillingPostalCode = string.Empty;

        #endregion

        #region Event Handlers

        /// <summary>
        /// Page_Load runs when the control is loaded
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            Page.ClientScript.RegisterClientScriptInclude("signuplists", Page.ResolveUrl("~/DesktopModules/DrameTra/Commerce/scripts/signup.ashx?PortalId=" + PortalId + "&TabId=" + TabId + "&ModuleId=" + ModuleId));

            if (this.Request.IsAuthenticated)
            {
                Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "apregform", "var formdefs ={}; formdefs.apreg = " + Utilities.Common.GetFile(Server.MapPath("~/DesktopModules/DrameTra/Commerce/config/apreg-auth.json")) + ";", true);
            }
            else
            {
                Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "apregform", "var formdefs ={}; formdefs.apreg = " + Utilities.Common.GetFile(Server.MapPath("~/DesktopModules/DrameTra/Commerce/config/apreg.json")) + ";", true);
            }

            Page.ClientScript.RegisterClientScriptBlock(Page.GetType(), "apbillform", "formdefs.apbill = " + Utilities.Common.GetFile(Server.MapPath("~/DesktopModules/DrameTra/Commerce/config/apbill.json")) + ";", true);
            
        }

        #endregion
    }
}
