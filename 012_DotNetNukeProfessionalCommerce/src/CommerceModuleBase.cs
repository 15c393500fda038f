using System;
using System.Web;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// Base of the store's front-end controls: the module context plus the store's settings, the
    /// current shopper and the helpers the views share.
    /// </summary>
    public class CommerceModuleBase : PortalModuleBase
    {

        /// <summary>The store's settings as saved now (read through the settings cache).</summary>
        public new CommerceSettings Settings
        {
            get { return new CommerceSettings(PortalId, ModuleId); }
        }

        public Shopper CurrentUser
        {
            get { return new Shopper(UserId > 0 ? UserInfo : null); }
        }

        /// <summary>The invoice number of the order being checked out, kept for the next step.</summary>
        public string OrderNumber
        {
            get { return Session["OrderNumber"] == null ? null : Convert.ToString(Session["OrderNumber"]); }
            set { Session["OrderNumber"] = value; }
        }

        /// <summary>Writes the control's output with its [RESX:key] tokens replaced by the store's texts.</summary>
        protected override void Render(System.Web.UI.HtmlTextWriter writer)
        {
            System.IO.StringWriter output = new System.IO.StringWriter();
            base.Render(new System.Web.UI.HtmlTextWriter(output));
            writer.Write(Localization.LocalizeControl(output.ToString()));
        }

        public string GetSharedResource(string key)
        {
            return Localization.GetSharedResource(key);
        }

        public string FormatMoney(decimal amount)
        {
            return Format.FormatMoney(amount, Settings.Currency);
        }

        public string FormatMoney(decimal amount, int moduleId)
        {
            return Format.FormatMoney(amount, PortalId, moduleId);
        }

        public string NavigateUrl(int tabId)
        {
            return Urls.NavigateUrl(tabId);
        }

        public string NavigateUrl(int tabId, params string[] additionalParameters)
        {
            return Urls.NavigateUrl(tabId, additionalParameters);
        }

        public string NavigateUrl(int tabId, string controlKey, string[] additionalParameters)
        {
            return Urls.NavigateUrl(tabId, controlKey, additionalParameters);
        }
    }
}
