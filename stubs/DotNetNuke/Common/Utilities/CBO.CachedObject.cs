// Stand-in for the platform's CBO, part 002: a cached object, loaded by the callback when it is not in the cache.
using System;

namespace DotNetNuke.Common.Utilities
{
    public partial class CBO
    {
        public static TObject GetCachedObject<TObject>(CacheItemArgs cacheItemArgs, CacheItemExpiredCallback cacheItemExpired)
        {
            var cached = DataCache.GetCache(cacheItemArgs.CacheKey);
            if (cached is TObject)
            {
                return (TObject)cached;
            }
            var value = (TObject)cacheItemExpired(cacheItemArgs);
            if (value != null && cacheItemArgs.CacheTimeOut > 0)
            {
                DataCache.SetCache(cacheItemArgs.CacheKey, value, DateTime.Now.AddMinutes(cacheItemArgs.CacheTimeOut));
            }
            return value;
        }
    }
}
