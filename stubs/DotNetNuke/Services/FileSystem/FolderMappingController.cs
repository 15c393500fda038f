// Stand-in for the platform's folder mapping controller (FolderMappings table).
using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Services.FileSystem
{
    public partial class FolderMappingController
    {
        private static readonly FolderMappingController instance = new FolderMappingController();

        public static FolderMappingController Instance
        {
            get { return instance; }
        }

        public FolderMappingInfo GetFolderMapping(int folderMappingID)
        {
            return CBO.FillObject<FolderMappingInfo>(DataProvider.Instance().Query("SELECT * FROM FolderMappings WHERE FolderMappingID = @p0", folderMappingID));
        }

        /// <summary>
        /// This stub writes only the settings, unlike DotNetNuke, which also updates the mapping's
        /// own row (name and priority).
        /// </summary>
        public void UpdateFolderMapping(FolderMappingInfo folderMapping)
        {
            foreach (string name in folderMapping.FolderMappingSettings.Keys)
            {
                DataProvider.Instance().Execute("REPLACE INTO FolderMappingsSettings (FolderMappingID, SettingName, SettingValue) VALUES (@p0, @p1, @p2)",
                                                folderMapping.FolderMappingID, name, folderMapping.FolderMappingSettings[name]);
            }
        }

        public List<FolderMappingInfo> GetFolderMappings(int portalID)
        {
            return CBO.FillCollection<FolderMappingInfo>(DataProvider.Instance().Query("SELECT * FROM FolderMappings WHERE PortalID = @p0 ORDER BY Priority, FolderMappingID", portalID));
        }
    }
}
