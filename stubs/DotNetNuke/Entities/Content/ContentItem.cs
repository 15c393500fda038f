// Stand-in for the platform's ContentItem: a piece of content (a module's or a tab's) with the tab it belongs to (table ContentItems).
using System;

namespace DotNetNuke.Entities.Content
{
    [Serializable]
    public partial class ContentItem
    {
        public ContentItem()
        {
            ContentItemId = -1;
            ContentTypeId = -1;
            ModuleID = -1;
            StateID = -1;
            TabID = -1;
        }

        public int ContentItemId { get; set; }
        public string Content { get; set; }
        public int ContentTypeId { get; set; }
        public string ContentKey { get; set; }
        public bool Indexed { get; set; }
        public int ModuleID { get; set; }
        public int StateID { get; set; }

        /// <summary>The tab the content belongs to; for a module shown on several tabs, its master tab.</summary>
        public int TabID { get; set; }
    }
}
