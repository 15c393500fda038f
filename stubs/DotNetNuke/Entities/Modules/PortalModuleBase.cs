// Stand-in for the platform's PortalModuleBase: the base of module controls, fed by the host page with its ModuleInfo.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Web.UI;
using DotNetNuke.Common;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions;
using DotNetNuke.UI.Containers;

namespace DotNetNuke.Entities.Modules
{
    public partial class PortalModuleBase : UserControl
    {
        private ModuleInfo moduleConfiguration;
        private Hashtable settings;
        private string localResourceFile;
        private ModuleActionCollection actions;
        private int nextActionId = -1;

        public ModuleInfo ModuleConfiguration
        {
            get
            {
                if (moduleConfiguration == null) moduleConfiguration = new ModuleInfo();
                return moduleConfiguration;
            }
            set
            {
                moduleConfiguration = value;
                settings = null;
            }
        }

        public int ModuleId
        {
            get { return ModuleConfiguration.ModuleID; }
            set { ModuleConfiguration.ModuleID = value; }
        }

        public int TabModuleId
        {
            get { return ModuleConfiguration.TabModuleID; }
            set { ModuleConfiguration.TabModuleID = value; }
        }

        public int TabId
        {
            get { return ModuleConfiguration.TabID != -1 ? ModuleConfiguration.TabID : (PortalSettings == null ? -1 : PortalSettings.ActiveTab.TabID); }
        }

        public int PortalId
        {
            get { return PortalSettings == null ? ModuleConfiguration.PortalID : PortalSettings.PortalId; }
        }

        public PortalSettings PortalSettings
        {
            get { return PortalController.GetCurrentPortalSettings(); }
        }

        public UserInfo UserInfo
        {
            get { return UserController.GetCurrentUserInfo(); }
        }

        public int UserId
        {
            get { return UserInfo.UserID; }
        }

        // Module settings, overlaid by the tab-module settings of this placement.
        public Hashtable Settings
        {
            get
            {
                if (settings == null)
                {
                    settings = new Hashtable(ModuleConfiguration.ModuleSettings);
                    foreach (DictionaryEntry entry in ModuleConfiguration.TabModuleSettings) settings[entry.Key] = entry.Value;
                }
                return settings;
            }
        }

        public string ControlPath
        {
            get { return TemplateSourceDirectory + "/"; }
        }

        public string ControlName
        {
            get { return Path.GetFileNameWithoutExtension(AppRelativeVirtualPath ?? ""); }
        }

        public string LocalResourceFile
        {
            get
            {
                if (string.IsNullOrEmpty(localResourceFile))
                {
                    localResourceFile = ControlPath + Services.Localization.Localization.LocalResourceDirectory + "/" + Path.GetFileName(AppRelativeVirtualPath ?? (ID ?? ""));
                }
                return localResourceFile;
            }
            set { localResourceFile = value; }
        }

        public bool IsEditable
        {
            // This checks only the module's edit permission; the platform's IsEditable is also
            // false while the page is in view mode, except on host pages.
            get { return ModulePermissionController.CanEditModuleContent(ModuleConfiguration); }
        }

        // A module placed on a host-only page (a page that only super users may see).
        public bool IsHostMenu
        {
            get { return PortalSettings != null && (PortalSettings.ActiveTab.PortalID == -1 || string.IsNullOrEmpty(PortalSettings.ActiveTab.AuthorizedRoles)); }
        }

        public Control ContainerControl
        {
            get
            {
                var parent = Parent;
                while (parent != null && !(parent is Container)) parent = parent.Parent;
                return parent;
            }
        }

        public ModuleActionCollection Actions
        {
            get
            {
                if (actions == null) actions = new ModuleActionCollection();
                return actions;
            }
            set { actions = value; }
        }

        public int GetNextActionID()
        {
            nextActionId++;
            return nextActionId;
        }

        public string LocalizeString(string key)
        {
            return Services.Localization.Localization.GetString(key, LocalResourceFile);
        }

        public string EditUrl()
        {
            return EditUrl("", "", "Edit");
        }

        public string EditUrl(string ControlKey)
        {
            return EditUrl("", "", ControlKey);
        }

        public string EditUrl(string KeyName, string KeyValue)
        {
            return EditUrl(KeyName, KeyValue, "Edit");
        }

        public string EditUrl(string KeyName, string KeyValue, string ControlKey)
        {
            return EditUrl(KeyName, KeyValue, ControlKey, new string[0]);
        }

        public string EditUrl(string KeyName, string KeyValue, string ControlKey, params string[] AdditionalParameters)
        {
            var parameters = new List<string> { "mid=" + ModuleId };
            if (!string.IsNullOrEmpty(KeyName) && !string.IsNullOrEmpty(KeyValue)) parameters.Add(KeyName + "=" + KeyValue);
            if (AdditionalParameters != null) parameters.AddRange(AdditionalParameters);
            return Globals.NavigateURL(TabId, string.IsNullOrEmpty(ControlKey) ? "Edit" : ControlKey, parameters.ToArray());
        }
    }
}
