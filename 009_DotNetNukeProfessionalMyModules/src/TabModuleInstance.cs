/*
 * Builds, for one portal, a flat list pairing each page with each module on it that is not marked
 * deleted and whose content the current user may edit. Every page returned by the portal page
 * query is visited in turn, and that page's modules are fetched and filtered before the next page
 * is read.
 */
using System.Collections.Generic;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Content;

namespace DotNetNuke.Professional.MyModules {
    public class TabModuleInstance {
        public ModuleInfo ModuleInfo { get; set; }
        public TabInfo TabInfo { get; set; }

        public static List<TabModuleInstance> ListOfPagesWithModuleEditPermissions(int portalId) {
            List<TabModuleInstance> results = new List<TabModuleInstance>();
            List<TabInfo> tabs = TabController.GetPortalTabs(portalId, -1, true, "", true, false, true, true, false);
            ModuleController mc = new ModuleController();
            foreach (TabInfo tab in tabs) {
                Dictionary<int, ModuleInfo> modules = mc.GetTabModules(tab.TabID);
                foreach (KeyValuePair<int, ModuleInfo> kvp in modules) {
                    ModuleInfo module = modules[kvp.Key];
                    // The deleted check comes first, so the permission check is never evaluated
                    // for deleted modules because && short-circuits.
                    if (!kvp.Value.IsDeleted && ModulePermissionController.CanEditModuleContent(module)) {
                        // show this page/module on the list
                        TabModuleInstance item = new TabModuleInstance();
                        item.ModuleInfo = module;
                        item.TabInfo = tab;
                        results.Add(item);
                    }
                }
            }
            return results;
        }
    }
}
