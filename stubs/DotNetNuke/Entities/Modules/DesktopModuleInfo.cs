// Stand-in for the platform's DesktopModuleInfo: an installed module (DesktopModules table).
using System;

namespace DotNetNuke.Entities.Modules
{
    [Serializable]
    public partial class DesktopModuleInfo
    {
        public DesktopModuleInfo()
        {
            DesktopModuleID = -1;
            ModuleName = "";
            FriendlyName = "";
            FolderName = "";
            Description = "";
            Version = "";
            BusinessControllerClass = "";
        }

        public int DesktopModuleID { get; set; }
        public string ModuleName { get; set; }
        public string FriendlyName { get; set; }
        public string FolderName { get; set; }
        public string Description { get; set; }
        public string Version { get; set; }
        public string BusinessControllerClass { get; set; }
    }
}
