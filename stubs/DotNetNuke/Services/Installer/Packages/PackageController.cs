// Stand-in for the platform's package controller: installed packages (table Packages; a desktop module is installed as a
// package of its name when the table does not list it).
using System;
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Framework;

namespace DotNetNuke.Services.Installer.Packages
{
    public partial class PackageController : ServiceLocator<IPackageController, PackageController>, IPackageController
    {
        public PackageInfo GetExtensionPackage(int portalId, Func<PackageInfo, bool> predicate)
        {
            return CBO.FillCollection<PackageInfo>(DataProvider.Instance().Query(
                       "SELECT DesktopModuleID AS PackageID, @p0 AS PortalID, ModuleName AS Name, FriendlyName, 'Module' AS PackageType, Version, FolderName FROM DesktopModules", portalId))
                      .FirstOrDefault(predicate);
        }

        protected override Func<IPackageController> GetFactory()
        {
            return () => new PackageController();
        }
    }
}
