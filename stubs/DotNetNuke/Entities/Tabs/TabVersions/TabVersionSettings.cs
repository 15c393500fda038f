// Stand-in for the platform's page versioning settings: how many versions a portal keeps (portal setting TabVersionsMaxNumber, 5 by default).
using System;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Framework;

namespace DotNetNuke.Entities.Tabs.TabVersions
{
    public partial class TabVersionSettings : ServiceLocator<TabVersionSettings, TabVersionSettings>
    {
        public const int DefaultMaxNumberOfVersions = 5;

        public int GetMaxNumberOfVersions(int portalId)
        {
            int max;
            return int.TryParse(PortalController.GetPortalSetting("TabVersionsMaxNumber", portalId, DefaultMaxNumberOfVersions.ToString()), out max) ? max : DefaultMaxNumberOfVersions;
        }

        protected override Func<TabVersionSettings> GetFactory()
        {
            return () => new TabVersionSettings();
        }
    }
}
