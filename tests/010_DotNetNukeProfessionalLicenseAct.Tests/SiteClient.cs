using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;

namespace LicenseActivation.Tests
{
    /// <summary>A visitor of the running site (SITE_URL): keeps its cookies, signs in and posts pages back.</summary>
    public class SiteClient
    {
        public static readonly string SiteUrl = (Environment.GetEnvironmentVariable("SITE_URL") ?? "http://127.0.0.1:8080/").TrimEnd('/') + "/";
        private readonly HttpClient _http = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer(), AllowAutoRedirect = false }) { Timeout = TimeSpan.FromSeconds(60) };

        public string Url { get; private set; }
        public string Html { get; private set; }

        public static SiteClient SignedIn(string user, string password)
        {
            var client = new SiteClient();
            client.Get("Default.aspx?ctl=Login");
            client.PostBack(null, new Dictionary<string, string> { { "txtUsername", user }, { "txtPassword", password }, { "cmdLogin", "Login" } });
            return client;
        }

        /// <summary>The address of the page that the menu names.</summary>
        public string PageUrl(string pageName)
        {
            Get("Default.aspx");
            var match = Regex.Match(Html, "<a[^>]*href=\"([^\"]*)\"[^>]*>\\s*" + Regex.Escape(pageName) + "\\s*</a>");
            Assert(match.Success, "no menu link to " + pageName);
            return WebUtility.HtmlDecode(match.Groups[1].Value);
        }

        public string Get(string url)
        {
            return Send(new HttpRequestMessage(HttpMethod.Get, new Uri(new Uri(Url ?? SiteUrl), url)));
        }

        /// <summary>Posts the current page's form back: the control whose id ends in <paramref name="target"/> raises its event.</summary>
        public string PostBack(string target, IDictionary<string, string> fields)
        {
            var form = new Dictionary<string, string>();
            foreach (Match m in Regex.Matches(Html, "<input[^>]*type=\"hidden\"[^>]*>"))
            {
                form[Attribute(m.Value, "name")] = WebUtility.HtmlDecode(Attribute(m.Value, "value"));
            }
            foreach (Match m in Regex.Matches(Html, "<input[^>]*type=\"(?:text|checkbox)\"[^>]*>"))
            {
                if (!m.Value.Contains("type=\"checkbox\"") || m.Value.Contains("checked"))
                {
                    form[Attribute(m.Value, "name")] = WebUtility.HtmlDecode(Attribute(m.Value, "value") ?? "on");
                }
            }
            foreach (Match m in Regex.Matches(Html, "<select[^>]*name=\"([^\"]+)\"[^>]*>(.*?)</select>", RegexOptions.Singleline))
            {
                var selected = Regex.Match(m.Groups[2].Value, "<option[^>]*selected=\"selected\"[^>]*value=\"([^\"]*)\"|<option[^>]*value=\"([^\"]*)\"[^>]*selected=\"selected\"");
                var first = Regex.Match(m.Groups[2].Value, "<option[^>]*value=\"([^\"]*)\"");
                if (selected.Success || first.Success)
                {
                    form[m.Groups[1].Value] = WebUtility.HtmlDecode(selected.Success ? selected.Groups[1].Value + selected.Groups[2].Value : first.Groups[1].Value);
                }
            }
            foreach (var field in fields)
            {
                form[Name(field.Key)] = field.Value;
            }
            if (target != null)
            {
                form["__EVENTTARGET"] = Name(target);
                form["__EVENTARGUMENT"] = "";
            }
            var action = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=\"([^\"]*)\"").Groups[1].Value);
            var request = new HttpRequestMessage(HttpMethod.Post, new Uri(new Uri(Url), action)) { Content = new FormUrlEncodedContent(form) };
            return Send(request);
        }

        /// <summary>The full name of the form field whose name ends with the given id.</summary>
        public string Name(string id)
        {
            var match = Regex.Match(Html, "(?:name=\"|__doPostBack\\(&#39;|__doPostBack\\(')([^\"&']*\\$" + Regex.Escape(id) + ")[\"&']");
            if (!match.Success)
            {
                match = Regex.Match(Html, "WebForm_PostBackOptions\\(&quot;([^&]*\\$" + Regex.Escape(id) + ")&quot;");
            }
            return match.Success ? match.Groups[1].Value : id;
        }

        private string Send(HttpRequestMessage request)
        {
            while (true)
            {
                HttpResponseMessage response;
                try
                {
                    response = _http.SendAsync(request).Result;
                }
                catch (AggregateException) when (request.Method == HttpMethod.Get)
                {
                    // A request that meets the application restarting (after web.config changed) may get no answer: ask again.
                    response = _http.SendAsync(new HttpRequestMessage(HttpMethod.Get, request.RequestUri)).Result;
                }
                using (response)
                {
                    Url = request.RequestUri.ToString();
                    if ((int)response.StatusCode >= 300 && (int)response.StatusCode < 400 && response.Headers.Location != null)
                    {
                        request = new HttpRequestMessage(HttpMethod.Get, new Uri(request.RequestUri, response.Headers.Location));
                        continue;
                    }
                    Html = response.Content.ReadAsStringAsync().Result;
                    return Html;
                }
            }
        }

        private static string Attribute(string tag, string name)
        {
            var m = Regex.Match(tag, "\\b" + name + "=\"([^\"]*)\"");
            return m.Success ? m.Groups[1].Value : null;
        }

        private static void Assert(bool condition, string message)
        {
            if (!condition) throw new InvalidOperationException(message);
        }

        /// <summary>The folder of the checkout (where site.sh is).</summary>
        public static string RepositoryRoot()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (dir != null && !File.Exists(Path.Combine(dir.FullName, "site.sh"))) dir = dir.Parent;
            return dir == null ? null : dir.FullName;
        }

        /// <summary>The site's build folder, build/$BuildTag.</summary>
        public static string BuildFolder()
        {
            return Path.Combine(RepositoryRoot(), "build", Environment.GetEnvironmentVariable("BuildTag") ?? "");
        }
    }
}
