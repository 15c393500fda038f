// Stand-in for the platform's ContentController: content items in MariaDB (table ContentItems).
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Tabs;

namespace DotNetNuke.Entities.Content
{
    public partial class ContentController
    {
        public ContentItem GetContentItem(int contentItemId)
        {
            return CBO.FillObject<ContentItem>(DataProvider.Instance().Query("SELECT * FROM ContentItems WHERE ContentItemID = @p0", contentItemId));
        }

        public int AddContentItem(ContentItem contentItem)
        {
            contentItem.ContentItemId = DataProvider.Instance().Execute(
                "INSERT INTO ContentItems (Content, ContentTypeID, TabID, ModuleID, ContentKey, Indexed, StateID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                contentItem.Content, contentItem.ContentTypeId, TabIdOf(contentItem), contentItem.ModuleID, contentItem.ContentKey, contentItem.Indexed, contentItem.StateID);
            var tab = contentItem as TabInfo;
            if (tab != null)
            {
                DataProvider.Instance().Execute("UPDATE Tabs SET ContentItemID = @p1, StateID = @p2 WHERE TabID = @p0", tab.TabID, tab.ContentItemId, tab.StateID);
            }
            return contentItem.ContentItemId;
        }

        public void UpdateContentItem(ContentItem contentItem)
        {
            DataProvider.Instance().Execute(
                "UPDATE ContentItems SET Content = @p1, ContentTypeID = @p2, TabID = @p3, ModuleID = @p4, ContentKey = @p5, Indexed = @p6, StateID = @p7 WHERE ContentItemID = @p0",
                contentItem.ContentItemId, contentItem.Content, contentItem.ContentTypeId, TabIdOf(contentItem), contentItem.ModuleID, contentItem.ContentKey, contentItem.Indexed, contentItem.StateID);
            var tab = contentItem as TabInfo;
            if (tab != null)
            {
                DataProvider.Instance().Execute("UPDATE Tabs SET StateID = @p1 WHERE TabID = @p0", tab.TabID, tab.StateID);
            }
            DataCache.ClearCache();
        }

        // A tab's own TabID hides the content item's one.
        private static int TabIdOf(ContentItem contentItem)
        {
            var tab = contentItem as TabInfo;
            return tab != null ? tab.TabID : contentItem.TabID;
        }
    }
}
