// Stand-in for the platform's ModuleController, part 002: its instance face, shared modules and the master tab of a module.
using System;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Modules
{
    public partial class ModuleController : IModuleController
    {
        /// <summary>A module is shared on a tab that is not its master tab.</summary>
        public bool IsSharedModule(ModuleInfo module)
        {
            return module != null && module.TabID != -1 && GetMasterTabId(module) != module.TabID;
        }

        /// <summary>The tab of the module's content item, else the first tab it was placed on.</summary>
        public int GetMasterTabId(ModuleInfo module)
        {
            var tabId = DataProvider.Instance().QueryScalar("SELECT TabID FROM ContentItems WHERE ModuleID = @p0 AND TabID > 0 ORDER BY ContentItemID LIMIT 1", module.ModuleID)
                        ?? DataProvider.Instance().QueryScalar("SELECT TabID FROM TabModules WHERE ModuleID = @p0 ORDER BY TabModuleID LIMIT 1", module.ModuleID);
            return tabId == null || tabId == DBNull.Value ? -1 : Convert.ToInt32(tabId);
        }

        /// <summary>Permission type 0 lets the module take the view permissions of its page; any other keeps them on the module.</summary>
        public void InitialModulePermission(ModuleInfo module, int tabId, int permissionType)
        {
            module.InheritViewPermissions = permissionType == 0;
        }
    }
}
