// Stand-in for the platform's DataCache: the ASP.NET cache (or a process dictionary outside the web).
using System;
using System.Collections;
using System.Web;
using System.Web.Caching;

namespace DotNetNuke.Common.Utilities
{
    public partial class DataCache
    {
        private static readonly Hashtable local = Hashtable.Synchronized(new Hashtable());

        public static object GetCache(string CacheKey)
        {
            return HttpRuntime.Cache != null ? HttpRuntime.Cache[CacheKey] : local[CacheKey];
        }

        public static T GetCache<T>(string CacheKey)
        {
            var value = GetCache(CacheKey);
            return value is T ? (T)value : default(T);
        }

        public static void SetCache(string CacheKey, object objObject)
        {
            if (objObject == null) { RemoveCache(CacheKey); return; }
            if (HttpRuntime.Cache != null) HttpRuntime.Cache.Insert(CacheKey, objObject); else local[CacheKey] = objObject;
        }

        public static void SetCache(string CacheKey, object objObject, DateTime AbsoluteExpiration)
        {
            if (objObject == null) { RemoveCache(CacheKey); return; }
            if (HttpRuntime.Cache != null) HttpRuntime.Cache.Insert(CacheKey, objObject, null, AbsoluteExpiration, Cache.NoSlidingExpiration); else local[CacheKey] = objObject;
        }

        public static void SetCache(string CacheKey, object objObject, TimeSpan SlidingExpiration)
        {
            if (objObject == null) { RemoveCache(CacheKey); return; }
            if (HttpRuntime.Cache != null) HttpRuntime.Cache.Insert(CacheKey, objObject, null, Cache.NoAbsoluteExpiration, SlidingExpiration); else local[CacheKey] = objObject;
        }

        public static void SetCache(string CacheKey, object objObject, CacheDependency objDependency)
        {
            if (objObject == null) { RemoveCache(CacheKey); return; }
            if (HttpRuntime.Cache != null) HttpRuntime.Cache.Insert(CacheKey, objObject, objDependency); else local[CacheKey] = objObject;
        }

        public static void RemoveCache(string CacheKey)
        {
            if (HttpRuntime.Cache != null) HttpRuntime.Cache.Remove(CacheKey);
            local.Remove(CacheKey);
        }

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
