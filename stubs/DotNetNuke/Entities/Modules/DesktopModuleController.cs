// Stand-in for the platform's DesktopModuleController: reads installed modules.
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Modules
{
    public partial class DesktopModuleController
    {
        /// <summary>
        /// portalID is ignored, so every portal gets the same row, whereas the platform uses the
        /// portal to choose among that portal's modules.
        /// </summary>
        public static DesktopModuleInfo GetDesktopModule(int desktopModuleID, int portalID)
        {
            return CBO.FillObject<DesktopModuleInfo>(DataProvider.Instance().Query("SELECT * FROM DesktopModules WHERE DesktopModuleID = @p0", desktopModuleID));
        }

        public static DesktopModuleInfo GetDesktopModuleByModuleName(string moduleName, int portalID)
        {
            return CBO.FillObject<DesktopModuleInfo>(DataProvider.Instance().Query("SELECT * FROM DesktopModules WHERE ModuleName = @p0", moduleName));
        }

        public static DesktopModuleInfo GetDesktopModuleByFriendlyName(string friendlyName)
        {
            return CBO.FillObject<DesktopModuleInfo>(DataProvider.Instance().Query("SELECT * FROM DesktopModules WHERE FriendlyName = @p0", friendlyName));
        }
    }
}
