// Stand-in for the platform's cache entry description: key, minutes to keep and priority.
using System.Web.Caching;

namespace DotNetNuke.Common.Utilities
{
    public partial class CacheItemArgs
    {
        public CacheItemArgs(string key, int timeout, CacheItemPriority priority)
        {
            CacheKey = key;
            CacheTimeOut = timeout;
            CachePriority = priority;
        }

        public string CacheKey { get; set; }
        public int CacheTimeOut { get; set; }
        public CacheItemPriority CachePriority { get; set; }
    }
}
