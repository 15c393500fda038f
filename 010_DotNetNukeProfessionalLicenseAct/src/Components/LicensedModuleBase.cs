using System;
using System.Web.UI;
using DotNetNuke.Common;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.Skins.Controls;
using ProApp = DotNetNuke.Professional.Application.ProApplication;

namespace DotNetNuke.Professional.Entities.Modules
{
    /// <summary>
    /// A module control of the professional edition. While the product has neither a valid licence nor a
    /// trial, the control shows the licence message in red and none of its own content.
    /// </summary>
    public class LicensedModuleBase : PortalModuleBase
    {
        private const string SharedResourceFile = "DesktopModules/DrameTra/LicenseActivation/App_LocalResources/SharedResources";

        private bool? _isLicensed;

        protected bool IsLicensed
        {
            get
            {
                if (!_isLicensed.HasValue)
                {
                    var proApp = DotNetNukeContext.Current.Application as ProApp;
                    _isLicensed = proApp != null && (proApp.IsTrial || proApp.HasValidLicense);
                }
                return _isLicensed.Value;
            }
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            if (!IsLicensed)
            {
                Skin.AddModuleMessage(this, Localization.GetString("Error.LicenseRequired", SharedResourceFile), ModuleMessage.ModuleMessageType.RedError);
            }
        }

        /// <summary>Renders nothing while unlicensed; so the page's event validation lets no postback reach the module's controls.</summary>
        protected override void Render(HtmlTextWriter writer)
        {
            if (IsLicensed)
            {
                base.Render(writer);
            }
        }
    }
}
