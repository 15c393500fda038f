// Stand-in for the platform's cache entry description: key and minutes to keep (the priority is not used).
using System.Web.Caching;

namespace DotNetNuke.Common.Utilities
{
    public partial class CacheItemArgs
    {
        public CacheItemArgs(string key, int timeout, CacheItemPriority priority)
        {
            CacheKey = key;
            CacheTimeOut = timeout;
        }

        public string CacheKey { get; set; }
        public int CacheTimeOut { get; set; }
    }
}
