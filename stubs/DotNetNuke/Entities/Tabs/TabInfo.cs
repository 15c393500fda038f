// Stand-in for the platform's TabInfo: a page of the portal (Tabs table) with its view/edit roles.
using System;
using System.Collections;
using DotNetNuke.Common;

namespace DotNetNuke.Entities.Tabs
{
    [Serializable]
    public partial class TabInfo
    {
        public TabInfo()
        {
            TabID = -1;
            PortalID = -1;
            ParentId = -1;
            TabName = "";
            Title = "";
            Description = "";
            TabPath = "";
            Url = "";
            SkinSrc = "";
            PageHeadText = "";
            CultureCode = "";
            AuthorizedRoles = "";
            AdministratorRoles = "";
            IsVisible = true;
            Modules = new ArrayList();
        }

        public int TabID { get; set; }
        public int PortalID { get; set; }
        public int TabOrder { get; set; }
        public string TabName { get; set; }
        public string Title { get; set; }
        public string Description { get; set; }
        public bool IsVisible { get; set; }
        public int ParentId { get; set; }
        public int Level { get; set; }
        public string TabPath { get; set; }
        public bool DisableLink { get; set; }
        public string Url { get; set; }
        public string SkinSrc { get; set; }
        public string PageHeadText { get; set; }
        public bool IsDeleted { get; set; }
        public bool HasChildren { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public string CultureCode { get; set; }

        // Roles (names, ';' separated) holding VIEW / EDIT permission on the tab.
        public string AuthorizedRoles { get; set; }
        public string AdministratorRoles { get; set; }

        public ArrayList Modules { get; set; }

        public bool IsSuperTab
        {
            get { return PortalID == -1; }
        }

        public string SkinPath
        {
            get { return Globals.ApplicationPath + "/Portals/_default/Skins/Plain/"; }
        }

        public string FullUrl
        {
            get { return string.IsNullOrEmpty(Url) ? Globals.NavigateURL(TabID) : Url; }
        }

        /// <summary>
        /// A shallow copy, so the clone shares this tab's Modules list; the platform's Clone builds
        /// a new TabInfo with its own collections.
        /// </summary>
        public TabInfo Clone()
        {
            return (TabInfo)MemberwiseClone();
        }
    }
}
