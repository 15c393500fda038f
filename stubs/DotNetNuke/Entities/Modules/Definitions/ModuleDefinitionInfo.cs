// Stand-in for the platform's ModuleDefinitionInfo: a definition of a desktop module (table ModuleDefinitions).
using System;

namespace DotNetNuke.Entities.Modules.Definitions
{
    [Serializable]
    public partial class ModuleDefinitionInfo
    {
        public int ModuleDefID { get; set; }
        public int DesktopModuleID { get; set; }
        public string FriendlyName { get; set; }
        public int DefaultCacheTime { get; set; }
    }
}
