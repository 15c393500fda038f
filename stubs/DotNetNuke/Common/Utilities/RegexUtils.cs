// Stand-in for the platform's regular expression cache.
using System;
using System.Collections.Concurrent;
using System.Text.RegularExpressions;

namespace DotNetNuke.Common.Utilities
{
    public static partial class RegexUtils
    {
        private static readonly ConcurrentDictionary<string, Regex> Cache = new ConcurrentDictionary<string, Regex>();

        public static Regex GetCachedRegex(string pattern, RegexOptions options = RegexOptions.None, int timeoutSeconds = 2)
        {
            return Cache.GetOrAdd(((int)options) + ":" + timeoutSeconds + ":" + pattern,
                                  _ => new Regex(pattern, options | RegexOptions.Compiled, TimeSpan.FromSeconds(timeoutSeconds)));
        }
    }
}
