// Stand-in for the platform's DesktopModuleInfo (part 021): its module definitions by friendly name.
using System.Collections.Generic;
using DotNetNuke.Entities.Modules.Definitions;

namespace DotNetNuke.Entities.Modules
{
    public partial class DesktopModuleInfo
    {
        public Dictionary<string, ModuleDefinitionInfo> ModuleDefinitions
        {
            get { return ModuleDefinitionController.GetModuleDefinitionsByDesktopModuleID(DesktopModuleID); }
        }
    }
}
