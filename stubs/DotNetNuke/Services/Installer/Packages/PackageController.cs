// Stand-in for the platform's package controller: installed packages, each desktop module being the package of its name.
using System;
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Framework;

namespace DotNetNuke.Services.Installer.Packages
{
    public partial class PackageController : ServiceLocator<IPackageController, PackageController>, IPackageController
    {
        // The desktop modules as packages of the portal @p0.
        private const string PackageSelect =
            "SELECT DesktopModuleID AS PackageID, @p0 AS PortalID, ModuleName AS Name, FriendlyName, 'Module' AS PackageType, Version, FolderName FROM DesktopModules ";

        public PackageInfo GetExtensionPackage(int portalId, Func<PackageInfo, bool> predicate)
        {
            return CBO.FillCollection<PackageInfo>(DataProvider.Instance().Query(PackageSelect, portalId)).FirstOrDefault(predicate);
        }

        protected override Func<IPackageController> GetFactory()
        {
            return () => new PackageController();
        }
    }
}
