// Stand-in for the platform's package controller contract.
using System;

namespace DotNetNuke.Services.Installer.Packages
{
    public partial interface IPackageController
    {
        PackageInfo GetExtensionPackage(int portalId, Func<PackageInfo, bool> predicate);
    }
}
