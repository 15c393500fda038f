// Stand-in for the platform's TabController (part 009's additions): the portal's pages with filters.
using System.Collections.Generic;
using System.Linq;
using DotNetNuke.Security.Permissions;

namespace DotNetNuke.Entities.Tabs
{
    public partial class TabController
    {
        public static List<TabInfo> GetPortalTabs(int portalId, int excludeTabId, bool includeNoneSpecified, string noneSpecifiedText, bool includeHidden, bool includeDeleted, bool includeURL, bool checkViewPermission, bool checkEditPermission)
        {
            var tabs = new List<TabInfo>();
            if (includeNoneSpecified)
            {
                tabs.Add(new TabInfo {TabID = -1, TabName = noneSpecifiedText, PortalID = portalId});
            }
            tabs.AddRange(GetTabs(portalId).Where(t => t.TabID != excludeTabId
                                                      && (includeHidden || t.IsVisible)
                                                      && (includeDeleted || !t.IsDeleted)
                                                      && (includeURL || string.IsNullOrEmpty(t.Url))
                                                      && (!checkViewPermission || TabPermissionController.CanViewPage(t))
                                                      && (!checkEditPermission || TabPermissionController.CanAdminPage(t))));
            return tabs;
        }
    }
}
