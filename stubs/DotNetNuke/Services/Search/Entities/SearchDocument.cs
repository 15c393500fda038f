// Stand-in for the platform's search document: what a module gives the search index.
using System;
using System.Collections.Generic;

namespace DotNetNuke.Services.Search.Entities
{
    [Serializable]
    public partial class SearchDocument
    {
        public SearchDocument()
        {
            Tags = new string[0];
        }

        public string UniqueKey { get; set; }
        public int PortalId { get; set; }
        public string Title { get; set; }
        public string Description { get; set; }
        public string Body { get; set; }
        public DateTime ModifiedTimeUtc { get; set; }
        public IEnumerable<string> Tags { get; set; }
    }
}
