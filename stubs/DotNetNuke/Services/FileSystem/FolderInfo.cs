// Stand-in for the platform's folder (Folders table); the path ends with "/" ("" is the root).
using System;

namespace DotNetNuke.Services.FileSystem
{
    [Serializable]
    public partial class FolderInfo : IFolderInfo
    {
        public int FolderID { get; set; }

        public int PortalID { get; set; }

        public string FolderPath { get; set; }

        public int FolderMappingID { get; set; }

        public string FolderName
        {
            get
            {
                string path = (FolderPath ?? "").TrimEnd('/');
                return path.Substring(path.LastIndexOf('/') + 1);
            }
        }
    }
}
