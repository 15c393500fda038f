// Stand-in for the platform's package controller (part 021): a package by name, and removing one.
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Services.Installer.Packages
{
    public partial class PackageController
    {
        public static PackageInfo GetPackageByName(string name)
        {
            return CBO.FillObject<PackageInfo>(DataProvider.Instance().Query(PackageSelect + "WHERE ModuleName = @p1", -1, name));
        }

        public static void DeletePackage(int packageID)
        {
            new Installer(new PackageInfo { PackageID = packageID }, "").UnInstall(false);
        }
    }
}
