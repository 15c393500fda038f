/*
 * Property bag for one version of an HTML module's content; only the constructor sets defaults.
 */
using System;
using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Modules.HtmlPro
{
    /// <summary>
    /// One version of a module's HTML content, as the GetAllHtmlText procedure returns it.
    /// </summary>
    public class HtmlTextInfo
    {
        /// <summary>
        /// ItemID and PublishDate start as the DotNetNuke null markers, so an unsaved or
        /// unpublished version differs from real values; other properties keep type defaults.
        /// </summary>
        public HtmlTextInfo()
        {
            ItemID = Null.NullInteger;
            PublishDate = Null.NullDate;
        }

        public int ItemID { get; set; }

        public int ModuleID { get; set; }

        public string Content { get; set; }

        public string Summary { get; set; }

        public int StateID { get; set; }

        public bool IsPublished { get; set; }

        public DateTime PublishDate { get; set; }

        public int Version { get; set; }

        public int PortalID { get; set; }

        public DateTime LastModifiedOnDate { get; set; }
    }
}
