// Stand-in for the platform's ModuleInfo, part 002: the module's content item, culture and tags.
using System;
using System.Collections.Generic;
using DotNetNuke.Data;
using DotNetNuke.Entities.Content.Taxonomy;

namespace DotNetNuke.Entities.Modules
{
    public partial class ModuleInfo
    {
        private int contentItemId = -1;

        /// <summary>The module's content item (table ContentItems); made on first use, on the first tab the module was placed on.</summary>
        public int ContentItemId
        {
            get
            {
                if (contentItemId == -1 && ModuleID > 0)
                {
                    var provider = DataProvider.Instance();
                    var id = provider.QueryScalar("SELECT ContentItemID FROM ContentItems WHERE ModuleID = @p0 ORDER BY ContentItemID LIMIT 1", ModuleID);
                    contentItemId = id != null && id != DBNull.Value
                        ? Convert.ToInt32(id)
                        : provider.Execute("INSERT INTO ContentItems (Content, ContentTypeID, TabID, ModuleID, ContentKey, Indexed, StateID) VALUES (@p1, " +
                                           "(SELECT ContentTypeID FROM ContentTypes WHERE ContentType = 'Module'), " +
                                           "IFNULL((SELECT TabID FROM TabModules WHERE ModuleID = @p0 ORDER BY TabModuleID LIMIT 1), @p2), @p0, '', 0, NULL)",
                                           ModuleID, ModuleTitle, TabID);
                }
                return contentItemId;
            }
            set { contentItemId = value; }
        }

        public string CultureCode { get; set; }

        /// <summary>The module in the portal's default language that this one translates; none without content localization.</summary>
        public ModuleInfo DefaultLanguageModule
        {
            get { return null; }
        }

        /// <summary>The module's tags; this host has no taxonomy, so none.</summary>
        public List<Term> Terms
        {
            get { return new List<Term>(); }
        }

        public string Alignment { get; set; }

        public void Initialize(int portalId)
        {
            PortalID = portalId;
            ModuleID = -1;
            TabModuleID = -1;
            ModuleDefID = -1;
            ModuleOrder = -1;
            PaneName = "ContentPane";
            ModuleTitle = "";
            CacheTime = 0;
            AllTabs = false;
            IsDeleted = false;
            InheritViewPermissions = true;
            DisplayTitle = true;
            Alignment = "";
        }
    }
}
