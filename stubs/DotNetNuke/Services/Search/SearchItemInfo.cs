// Stand-in for the platform's search item: one entry a module hands to the host's indexer.
using System;

namespace DotNetNuke.Services.Search
{
    public partial class SearchItemInfo
    {
        public SearchItemInfo(string title, string description, int author, DateTime pubDate, int moduleId, string searchKey, string content, string guid, int image)
        {
            Title = title;
            Description = description;
            Author = author;
            PubDate = pubDate;
            ModuleId = moduleId;
            SearchKey = searchKey;
            Content = content;
            GUID = guid;
            ImageFileId = image;
        }

        public string Title { get; set; }
        public string Description { get; set; }
        public int Author { get; set; }
        public DateTime PubDate { get; set; }
        public int ModuleId { get; set; }
        public string SearchKey { get; set; }
        public string Content { get; set; }
        public string GUID { get; set; }
        public int ImageFileId { get; set; }
    }
}
