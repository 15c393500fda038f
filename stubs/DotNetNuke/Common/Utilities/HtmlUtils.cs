// Stand-in for the platform's HTML helpers: plain text of HTML, shortening, and absolute links on the portal's aliases made relative.
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Web;

namespace DotNetNuke.Common.Utilities
{
    public partial class HtmlUtils
    {
        /// <summary>The text of the HTML (encoded or not): tags removed, entities decoded, punctuation removed when asked, whitespace collapsed.</summary>
        public static string Clean(string HTML, bool RemovePunctuation)
        {
            if (string.IsNullOrEmpty(HTML))
            {
                return string.Empty;
            }
            var text = Regex.Replace(HttpUtility.HtmlDecode(HTML), "<[^>]*>", " ");
            text = HttpUtility.HtmlDecode(text);
            if (RemovePunctuation)
            {
                text = Regex.Replace(text, @"[\p{P}]", " ");
            }
            return Regex.Replace(text, @"\s+", " ").Trim();
        }

        /// <summary>The text cut to <paramref name="length"/> characters with the suffix added.</summary>
        public static string Shorten(string txt, int length, string suffix)
        {
            if (txt == null || txt.Length <= length)
            {
                return txt;
            }
            return txt.Substring(0, length) + suffix;
        }

        /// <summary>Links such as http://alias/path become /path for each of the given aliases.</summary>
        public static string AbsoluteToRelativeUrls(string html, IEnumerable<string> aliases)
        {
            if (string.IsNullOrEmpty(html))
            {
                return html;
            }
            foreach (var alias in aliases)
            {
                var host = alias.TrimEnd('/');
                var root = host.Contains("/") ? host.Substring(host.IndexOf('/')) : string.Empty;
                html = Regex.Replace(html, "(?<=(src|href|background)=[\"'])https?://" + Regex.Escape(host) + "(?=[/\"'])",
                                     root, RegexOptions.IgnoreCase);
            }
            return html;
        }
    }
}
