// Stand-in for the platform's PackageInfo: an installed extension package (table Packages).
using System;

namespace DotNetNuke.Services.Installer.Packages
{
    [Serializable]
    public partial class PackageInfo
    {
        public int PackageID { get; set; }
        public int PortalID { get; set; }
        public string Name { get; set; }
        public string FriendlyName { get; set; }
        public string PackageType { get; set; }
        public string Version { get; set; }
        public string FolderName { get; set; }
    }
}
