// Stand-in for the platform's DataCache: the ASP.NET cache (or a process dictionary outside the web), with each
// item kept under the platform's key prefix DORVATOR_ (the Web Server Manager lists and expires the items by it).
using System;
using System.Collections;
using System.Web;
using System.Web.Caching;

namespace DotNetNuke.Common.Utilities
{
    public partial class DataCache
    {
        private const string CachePrefix = "DORVATOR_";
        private static readonly Hashtable local = Hashtable.Synchronized(new Hashtable());

        public static object GetCache(string CacheKey)
        {
            return HttpRuntime.Cache != null ? HttpRuntime.Cache[CachePrefix + CacheKey] : local[CachePrefix + CacheKey];
        }

        public static T GetCache<T>(string CacheKey)
        {
            var value = GetCache(CacheKey);
            return value is T ? (T)value : default(T);
        }

        public static void SetCache(string CacheKey, object objObject)
        {
            if (objObject == null) { RemoveCache(CacheKey); return; }
            if (HttpRuntime.Cache != null) HttpRuntime.Cache.Insert(CachePrefix + CacheKey, objObject); else local[CachePrefix + CacheKey] = objObject;
        }

        public static void SetCache(string CacheKey, object objObject, DateTime AbsoluteExpiration)
        {
            if (objObject == null) { RemoveCache(CacheKey); return; }
            if (HttpRuntime.Cache != null) HttpRuntime.Cache.Insert(CachePrefix + CacheKey, objObject, null, AbsoluteExpiration, Cache.NoSlidingExpiration); else local[CachePrefix + CacheKey] = objObject;
        }

        public static void SetCache(string CacheKey, object objObject, TimeSpan SlidingExpiration)
        {
            if (objObject == null) { RemoveCache(CacheKey); return; }
            if (HttpRuntime.Cache != null) HttpRuntime.Cache.Insert(CachePrefix + CacheKey, objObject, null, Cache.NoAbsoluteExpiration, SlidingExpiration); else local[CachePrefix + CacheKey] = objObject;
        }

        public static void SetCache(string CacheKey, object objObject, CacheDependency objDependency)
        {
            if (objObject == null) { RemoveCache(CacheKey); return; }
            if (HttpRuntime.Cache != null) HttpRuntime.Cache.Insert(CachePrefix + CacheKey, objObject, objDependency); else local[CachePrefix + CacheKey] = objObject;
        }

        public static void RemoveCache(string CacheKey)
        {
            if (HttpRuntime.Cache != null) HttpRuntime.Cache.Remove(CachePrefix + CacheKey);
            local.Remove(CachePrefix + CacheKey);
        }

        /// <summary>
        /// The Cascade flag is ignored here and the whole cache is cleared, while the platform
        /// clears only host-level items unless asked to cascade.
        /// </summary>
        public static void ClearHostCache(bool Cascade)
        {
            ClearCache();
        }

        public static void ClearUserCache(int PortalId, string username)
        {
            RemoveCache("UserInfo_" + PortalId + "_" + username);
        }

        public static void ClearCache()
        {
            // This removes every item in the ASP.NET cache, including keys without CachePrefix,
            // whereas the platform clears only its own prefixed items.
            if (HttpRuntime.Cache != null)
            {
                var keys = new ArrayList();
                foreach (DictionaryEntry entry in HttpRuntime.Cache) keys.Add(entry.Key);
                foreach (string key in keys) HttpRuntime.Cache.Remove(key);
            }
            local.Clear();
        }
    }
}
