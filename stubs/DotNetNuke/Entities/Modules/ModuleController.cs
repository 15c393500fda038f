// Stand-in for the platform's ModuleController: module instances, their placement on tabs and their settings.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Modules
{
    public partial class ModuleController
    {
        private static readonly ModuleController instance = new ModuleController();

        internal const string ModuleSelect =
            "SELECT tm.TabModuleID, tm.TabID, m.ModuleID, m.PortalID, m.ModuleDefID, md.DesktopModuleID, tm.ModuleTitle, tm.PaneName, tm.ModuleOrder, " +
            "tm.CacheTime, tm.ContainerSrc, tm.Header, tm.Footer, tm.DisplayTitle, m.AllTabs, (m.IsDeleted OR IFNULL(tm.IsDeleted, 0)) AS IsDeleted, " +
            "m.InheritViewPermissions, mc.ModuleControlID AS ModuleControlId, mc.ControlSrc, mc.ControlKey, mc.ControlTitle, mc.ControlType, " +
            "md.FriendlyName, dm.ModuleName, dm.FolderName " +
            "FROM Modules m JOIN ModuleDefinitions md ON md.ModuleDefID = m.ModuleDefID JOIN DesktopModules dm ON dm.DesktopModuleID = md.DesktopModuleID " +
            "LEFT JOIN TabModules tm ON tm.ModuleID = m.ModuleID " +
            "LEFT JOIN ModuleControls mc ON mc.ModuleDefID = m.ModuleDefID AND mc.ControlKey = '' ";

        public static ModuleController Instance
        {
            get { return instance; }
        }

        public ModuleInfo GetModule(int moduleID)
        {
            return CBO.FillObject<ModuleInfo>(DataProvider.Instance().Query(ModuleSelect + "WHERE m.ModuleID = @p0 ORDER BY tm.TabModuleID LIMIT 1", moduleID));
        }

        public ModuleInfo GetModule(int moduleID, int tabID)
        {
            return GetModule(moduleID, tabID, false);
        }

        /// <summary>
        /// ignoreCache changes nothing here because this stub keeps no cache and always queries,
        /// whereas in the platform false lets the module come from the tab's cached modules.
        /// </summary>
        public ModuleInfo GetModule(int moduleID, int tabID, bool ignoreCache)
        {
            if (tabID == Null.NullInteger) return GetModule(moduleID);
            return CBO.FillObject<ModuleInfo>(DataProvider.Instance().Query(ModuleSelect + "WHERE m.ModuleID = @p0 AND tm.TabID = @p1", moduleID, tabID)) ?? GetModule(moduleID);
        }

        public Dictionary<int, ModuleInfo> GetTabModules(int tabID)
        {
            var modules = new Dictionary<int, ModuleInfo>();
            foreach (var module in CBO.FillCollection<ModuleInfo>(DataProvider.Instance().Query(ModuleSelect + "WHERE tm.TabID = @p0 ORDER BY tm.PaneName, tm.ModuleOrder, tm.TabModuleID", tabID)))
            {
                if (!modules.ContainsKey(module.ModuleID)) modules.Add(module.ModuleID, module);
            }
            return modules;
        }

        public ArrayList GetModules(int portalID)
        {
            return CBO.FillCollection(DataProvider.Instance().Query(ModuleSelect + "WHERE m.PortalID = @p0 ORDER BY m.ModuleID", portalID), typeof(ModuleInfo));
        }

        public ModuleInfo GetModuleByDefinition(int portalId, string friendlyName)
        {
            return CBO.FillObject<ModuleInfo>(DataProvider.Instance().Query(ModuleSelect + "WHERE m.PortalID = @p0 AND md.FriendlyName = @p1 AND m.IsDeleted = 0 ORDER BY m.ModuleID LIMIT 1", portalId, friendlyName));
        }

        /// <summary>
        /// Writes only the Modules and TabModules rows, whereas the platform's AddModule also saves
        /// the module's permissions, creates its content item and clears the cache.
        /// </summary>
        public int AddModule(ModuleInfo module)
        {
            if (module.ModuleID == Null.NullInteger)
            {
                module.ModuleID = DataProvider.Instance().Execute("INSERT INTO Modules (PortalID, ModuleDefID, AllTabs, IsDeleted, InheritViewPermissions) VALUES (@p0, @p1, @p2, 0, @p3)",
                    module.PortalID, module.ModuleDefID, module.AllTabs, module.InheritViewPermissions);
            }
            if (module.TabID != Null.NullInteger)
            {
                module.TabModuleID = DataProvider.Instance().Execute("INSERT INTO TabModules (TabID, ModuleID, ModuleTitle, PaneName, ModuleOrder, CacheTime, ContainerSrc, Header, Footer, DisplayTitle, IsDeleted) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, 0)",
                    module.TabID, module.ModuleID, module.ModuleTitle, module.PaneName, module.ModuleOrder, module.CacheTime, module.ContainerSrc, module.Header, module.Footer, module.DisplayTitle);
            }
            return module.ModuleID;
        }

        public Hashtable GetModuleSettings(int ModuleId)
        {
            return ReadSettings(DataProvider.Instance().Query("SELECT SettingName, SettingValue FROM ModuleSettings WHERE ModuleID = @p0", ModuleId));
        }

        public Hashtable GetTabModuleSettings(int TabModuleId)
        {
            return ReadSettings(DataProvider.Instance().Query("SELECT SettingName, SettingValue FROM TabModuleSettings WHERE TabModuleID = @p0", TabModuleId));
        }

        public void UpdateModuleSetting(int ModuleId, string SettingName, string SettingValue)
        {
            DataProvider.Instance().Execute("REPLACE INTO ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@p0, @p1, @p2)", ModuleId, SettingName, SettingValue);
        }

        public void UpdateTabModuleSetting(int TabModuleId, string SettingName, string SettingValue)
        {
            DataProvider.Instance().Execute("REPLACE INTO TabModuleSettings (TabModuleID, SettingName, SettingValue) VALUES (@p0, @p1, @p2)", TabModuleId, SettingName, SettingValue);
        }

        /// <summary>
        /// moduleID is ignored and the whole data cache is cleared, whereas the platform works on
        /// the given module only.
        /// </summary>
        public static void SynchronizeModule(int moduleID)
        {
            DataCache.ClearCache();
        }

        private static Hashtable ReadSettings(IDataReader dr)
        {
            var settings = new Hashtable();
            try
            {
                while (dr.Read())
                {
                    settings[dr.GetString(0)] = dr.IsDBNull(1) ? "" : dr.GetString(1);
                }
            }
            finally
            {
                dr.Close();
            }
            return settings;
        }
    }
}
