// Stand-in for the platform's PortalController, part 002: the current portal through the contract, and a setting update with cache clearing.
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Entities.Portals
{
    public partial class PortalController
    {
        PortalSettings IPortalController.GetCurrentPortalSettings()
        {
            return GetCurrentPortalSettings();
        }

        public static void UpdatePortalSetting(int portalID, string settingName, string settingValue, bool clearCache)
        {
            UpdatePortalSetting(portalID, settingName, settingValue);
            if (clearCache)
            {
                DataCache.ClearCache();
            }
        }
    }
}
