// Stand-in for the platform's TabController: reads the portal's pages and their permissions.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Tabs
{
    public partial class TabController
    {
        private static readonly TabController instance = new TabController();

        internal const string TabSelect =
            "SELECT t.*, EXISTS (SELECT 1 FROM Tabs c WHERE c.ParentId = t.TabID AND c.IsDeleted = 0) AS HasChildren, " +
            "(SELECT GROUP_CONCAT(CASE tp.RoleID WHEN -1 THEN 'All Users' WHEN -3 THEN 'Unauthenticated Users' ELSE r.RoleName END SEPARATOR ';') " +
            " FROM TabPermission tp LEFT JOIN Roles r ON r.RoleID = tp.RoleID WHERE tp.TabID = t.TabID AND tp.PermissionKey = 'VIEW' AND tp.AllowAccess = 1) AS AuthorizedRoles, " +
            "(SELECT GROUP_CONCAT(CASE tp.RoleID WHEN -1 THEN 'All Users' ELSE r.RoleName END SEPARATOR ';') " +
            " FROM TabPermission tp LEFT JOIN Roles r ON r.RoleID = tp.RoleID WHERE tp.TabID = t.TabID AND tp.PermissionKey = 'EDIT' AND tp.AllowAccess = 1) AS AdministratorRoles " +
            "FROM Tabs t ";

        public static TabController Instance
        {
            get { return instance; }
        }

        public TabInfo GetTab(int TabId)
        {
            return CBO.FillObject<TabInfo>(DataProvider.Instance().Query(TabSelect + "WHERE t.TabID = @p0", TabId));
        }

        /// <summary>
        /// PortalId is ignored here; the platform looks the tab up among that portal's cached tabs.
        /// </summary>
        public TabInfo GetTab(int TabId, int PortalId)
        {
            return GetTab(TabId);
        }

        /// <summary>
        /// Both PortalId and ignoreCache are ignored, so this always queries the database; the
        /// platform reads its tab cache unless ignoreCache is true.
        /// </summary>
        public TabInfo GetTab(int TabId, int PortalId, bool ignoreCache)
        {
            return GetTab(TabId);
        }

        public TabInfo GetTabByName(string TabName, int PortalId)
        {
            return CBO.FillObject<TabInfo>(DataProvider.Instance().Query(TabSelect + "WHERE t.TabName = @p0 AND t.PortalID = @p1 AND t.IsDeleted = 0 ORDER BY t.TabID LIMIT 1", TabName, PortalId));
        }

        /// <summary>
        /// The cultureCode argument is ignored here, so the path matches whatever page has it,
        /// while the platform picks the page for that culture.
        /// </summary>
        public static int GetTabByTabPath(int portalId, string tabPath, string cultureCode)
        {
            var id = DataProvider.Instance().QueryScalar("SELECT TabID FROM Tabs WHERE PortalID = @p0 AND TabPath = @p1 AND IsDeleted = 0 LIMIT 1", portalId, tabPath);
            return id == null ? Null.NullInteger : System.Convert.ToInt32(id);
        }

        /// <summary>
        /// The includeNoneSpecified argument is ignored here, so no "None Specified" entry (TabID
        /// -1) is added, unlike the platform.
        /// </summary>
        public static List<TabInfo> GetPortalTabs(int portalId, int excludeTabId, bool includeNoneSpecified, bool includeHidden)
        {
            return GetTabs(portalId).Where(t => t.TabID != excludeTabId && !t.IsDeleted && (includeHidden || t.IsVisible)).ToList();
        }

        public TabCollection GetTabsByPortal(int portalId)
        {
            var tabs = new TabCollection();
            foreach (var tab in GetTabs(portalId)) tabs[tab.TabID] = tab;
            return tabs;
        }

        // All tabs of a portal in menu order (TabOrder), deleted ones too.
        internal static List<TabInfo> GetTabs(int portalId)
        {
            return CBO.FillCollection<TabInfo>(DataProvider.Instance().Query(TabSelect + "WHERE t.PortalID = @p0 ORDER BY t.TabOrder, t.TabID", portalId));
        }
    }
}
