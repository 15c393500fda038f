// Stand-in for the platform's extension installer: uninstalling a module package removes its registration, its modules and
// its folder under DesktopModules.
using System.IO;
using DotNetNuke.Data;
using DotNetNuke.Services.Installer.Packages;

namespace DotNetNuke.Services.Installer
{
    public partial class Installer
    {
        private readonly PackageInfo _package;
        private readonly string _physicalSitePath;

        public Installer(PackageInfo package, string physicalSitePath)
        {
            _package = package;
            _physicalSitePath = physicalSitePath;
        }

        public bool UnInstall(bool deleteFiles)
        {
            var provider = DataProvider.Instance();
            provider.Execute("DELETE tm FROM TabModules tm JOIN Modules m ON m.ModuleID = tm.ModuleID JOIN ModuleDefinitions md ON md.ModuleDefID = m.ModuleDefID WHERE md.DesktopModuleID = @p0", _package.PackageID);
            provider.Execute("DELETE m FROM Modules m JOIN ModuleDefinitions md ON md.ModuleDefID = m.ModuleDefID WHERE md.DesktopModuleID = @p0", _package.PackageID);
            provider.Execute("DELETE mc FROM ModuleControls mc JOIN ModuleDefinitions md ON md.ModuleDefID = mc.ModuleDefID WHERE md.DesktopModuleID = @p0", _package.PackageID);
            provider.Execute("DELETE FROM ModuleDefinitions WHERE DesktopModuleID = @p0", _package.PackageID);
            provider.Execute("DELETE FROM DesktopModules WHERE DesktopModuleID = @p0", _package.PackageID);
            if (deleteFiles && !string.IsNullOrEmpty(_package.FolderName))
            {
                var folder = Path.Combine(_physicalSitePath, "DesktopModules", _package.FolderName);
                if (Directory.Exists(folder))
                {
                    Directory.Delete(folder, true);
                }
            }
            // This stub always returns true and writes no installer log; the platform's UnInstall
            // runs the package's uninstall components and returns whether they succeeded.
            return true;
        }
    }
}
