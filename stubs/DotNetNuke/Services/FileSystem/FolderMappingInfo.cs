// Stand-in for the platform's folder mapping: which folder provider keeps a portal's folders, with its settings.
using System;
using System.Collections;
using DotNetNuke.Data;

namespace DotNetNuke.Services.FileSystem
{
    [Serializable]
    public partial class FolderMappingInfo
    {
        private Hashtable _folderMappingSettings;

        public int FolderMappingID { get; set; }

        public int PortalID { get; set; }

        public string MappingName { get; set; }

        public string FolderProviderType { get; set; }

        public int Priority { get; set; }

        public Hashtable FolderMappingSettings
        {
            get
            {
                if (_folderMappingSettings == null)
                {
                    _folderMappingSettings = new Hashtable();
                    using (var dr = DataProvider.Instance().Query("SELECT SettingName, SettingValue FROM FolderMappingsSettings WHERE FolderMappingID = @p0", FolderMappingID))
                    {
                        while (dr.Read())
                        {
                            _folderMappingSettings[dr.GetString(0)] = dr.IsDBNull(1) ? null : dr.GetString(1);
                        }
                    }
                }
                return _folderMappingSettings;
            }
        }
    }
}
