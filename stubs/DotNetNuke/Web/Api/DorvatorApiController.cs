// Stand-in for the platform's Web API controller base: the request's portal and the signed-in user; anonymous callers are refused unless an action allows them.
using System.Web.Http;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Web.Api
{
    [DorvatorAuthorize]
    public abstract partial class DorvatorApiController : ApiController
    {
        private PortalSettings _portalSettings;

        /// <summary>The portal of the request's alias; its ActiveTab is the tab that the caller names (header or query TabId).</summary>
        public PortalSettings PortalSettings
        {
            get
            {
                if (_portalSettings == null)
                {
                    _portalSettings = PortalController.GetCurrentPortalSettings() ?? new PortalSettings(0);
                    var tabId = Request.FindTabId();
                    if (tabId > 0)
                    {
                        var tab = TabController.Instance.GetTab(tabId, _portalSettings.PortalId);
                        if (tab != null)
                        {
                            _portalSettings.ActiveTab = tab;
                        }
                    }
                }
                return _portalSettings;
            }
        }

        public UserInfo UserInfo
        {
            get { return UserController.Instance.GetCurrentUserInfo(); }
        }
    }
}
