// Stand-in for the platform's IModuleController: the instance face of ModuleController.
using System.Collections.Generic;

namespace DotNetNuke.Entities.Modules
{
    public partial interface IModuleController
    {
        ModuleInfo GetModule(int moduleID, int tabID, bool ignoreCache);
        Dictionary<int, ModuleInfo> GetTabModules(int tabID);
        int AddModule(ModuleInfo module);
        void InitialModulePermission(ModuleInfo module, int tabId, int permissionType);
        bool IsSharedModule(ModuleInfo module);
        int GetMasterTabId(ModuleInfo module);
    }
}
