// Stand-in for the platform's ModuleInfo: a module instance placed on a tab (Modules joined with TabModules).
using System;
using System.Collections;
using DotNetNuke.Security;

namespace DotNetNuke.Entities.Modules
{
    [Serializable]
    public partial class ModuleInfo
    {
        private Hashtable moduleSettings;
        private Hashtable tabModuleSettings;

        public ModuleInfo()
        {
            ModuleID = -1;
            TabID = -1;
            TabModuleID = -1;
            PortalID = -1;
            ModuleDefID = -1;
            DesktopModuleID = -1;
            ModuleControlId = -1;
            ModuleTitle = "";
            PaneName = "ContentPane";
            ContainerSrc = "";
            Header = "";
            Footer = "";
            ControlSrc = "";
            ControlKey = "";
            ControlTitle = "";
            FriendlyName = "";
            ModuleName = "";
            FolderName = "";
            DisplayTitle = true;
            InheritViewPermissions = true;
            CacheTime = 0;
        }

        public int ModuleID { get; set; }
        public int TabID { get; set; }
        public int TabModuleID { get; set; }
        public int PortalID { get; set; }
        public int ModuleDefID { get; set; }
        public int DesktopModuleID { get; set; }
        public int ModuleControlId { get; set; }
        public string ModuleTitle { get; set; }
        public string PaneName { get; set; }
        public int ModuleOrder { get; set; }
        public int CacheTime { get; set; }
        public string ContainerSrc { get; set; }
        public string Header { get; set; }
        public string Footer { get; set; }
        public bool DisplayTitle { get; set; }
        public bool AllTabs { get; set; }
        public bool IsDeleted { get; set; }
        public bool InheritViewPermissions { get; set; }
        public string ControlSrc { get; set; }
        public string ControlKey { get; set; }
        public string ControlTitle { get; set; }
        public SecurityAccessLevel ControlType { get; set; }
        public string FriendlyName { get; set; }
        public string ModuleName { get; set; }
        public string FolderName { get; set; }

        /// <summary>
        /// Queries on every access, keeps nothing and gives null when no row matches, whereas the
        /// platform stores the desktop module it loads on the instance.
        /// </summary>
        public DesktopModuleInfo DesktopModule
        {
            get { return DesktopModuleController.GetDesktopModule(DesktopModuleID, PortalID); }
        }

        public Hashtable ModuleSettings
        {
            get
            {
                if (moduleSettings == null) moduleSettings = ModuleController.Instance.GetModuleSettings(ModuleID);
                return moduleSettings;
            }
        }

        public Hashtable TabModuleSettings
        {
            get
            {
                if (tabModuleSettings == null) tabModuleSettings = ModuleController.Instance.GetTabModuleSettings(TabModuleID);
                return tabModuleSettings;
            }
        }

        public ModuleInfo Clone()
        {
            var clone = (ModuleInfo)MemberwiseClone();
            clone.moduleSettings = null;
            clone.tabModuleSettings = null;
            return clone;
        }
    }
}
