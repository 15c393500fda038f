// Stand-in for the platform's change control settings: a tab is under change control while page versioning is on for its portal
// (portal setting TabVersioningEnabled) and the tab does not turn it off (tab setting TabVersioningEnabled).
using System;
using DotNetNuke.Data;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Framework;

namespace DotNetNuke.Entities.Tabs
{
    public partial class TabChangeSettings : ServiceLocator<ITabChangeSettings, TabChangeSettings>, ITabChangeSettings
    {
        public const string TabVersioningEnabledKey = "TabVersioningEnabled";

        public bool IsChangeControlEnabled(int portalId, int tabId)
        {
            bool enabled;
            if (!bool.TryParse(PortalController.GetPortalSetting(TabVersioningEnabledKey, portalId, "False"), out enabled) || !enabled)
            {
                return false;
            }
            var tabSetting = DataProvider.Instance().QueryScalar("SELECT SettingValue FROM TabSettings WHERE TabID = @p0 AND SettingName = @p1", tabId, TabVersioningEnabledKey) as string;
            return tabSetting == null || !bool.TryParse(tabSetting, out enabled) || enabled;
        }

        protected override Func<ITabChangeSettings> GetFactory()
        {
            return () => new TabChangeSettings();
        }
    }
}
