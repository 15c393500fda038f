using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading;

namespace TestSupport
{
    /// <summary>A visitor of the running site (env SITE_URL): keeps its cookies, signs in and posts WebForms pages back.</summary>
    public partial class SiteClient
    {
        public static readonly string SiteUrl = (Environment.GetEnvironmentVariable("SITE_URL") ?? "http://127.0.0.1:8080/").TrimEnd('/') + "/";
        private readonly HttpClient _http = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { Timeout = TimeSpan.FromMinutes(3) };

        public string Url { get; private set; }
        public string Html { get; private set; }
        public HttpStatusCode StatusCode { get; private set; }

        /// <summary>A new visitor signed in through the login form (ctl=Login).</summary>
        public static SiteClient SignedIn(string user, string password)
        {
            var client = new SiteClient();
            client.Login(user, password);
            return client;
        }

        /// <summary>Fills and posts the login form; the page that comes back is in Html.</summary>
        public string Login(string user, string password)
        {
            Get("Default.aspx?ctl=Login");
            return PostBack(null, new Dictionary<string, string> { { "txtUsername", user }, { "txtPassword", password }, { "cmdLogin", "Login" } });
        }

        public string Logout()
        {
            return Get("Default.aspx?ctl=Logout");
        }

        /// <summary>The names of the pages in the drop-down menu of the current page.</summary>
        public List<string> MenuPages()
        {
            var names = new List<string>();
            var menu = Regex.Match(Html ?? "", "<ul class='jd_menu[^']*'>(.*?)</ul>\\s*</div>", RegexOptions.Singleline);
            foreach (Match m in Regex.Matches(menu.Groups[1].Value, "<span>([^<]*)</span>"))
            {
                names.Add(WebUtility.HtmlDecode(m.Groups[1].Value));
            }
            return names;
        }

        /// <summary>The address of the page that the menu names.</summary>
        public string PageUrl(string pageName)
        {
            Get("Default.aspx");
            var match = Regex.Match(Html, "<a[^>]*href=['\"]([^'\"]*)['\"][^>]*>\\s*(?:<span>)?" + Regex.Escape(pageName) + "\\s*(?:</span>)?</a>");
            if (!match.Success) throw new InvalidOperationException("no menu link to " + pageName);
            return WebUtility.HtmlDecode(match.Groups[1].Value);
        }

        public string Get(string url)
        {
            return Send(new HttpRequestMessage(HttpMethod.Get, new Uri(new Uri(Url ?? SiteUrl), url)));
        }

        /// <summary>
        /// Posts the current page's form back with its hidden fields (__VIEWSTATE, __EVENTVALIDATION, ...), text boxes,
        /// checked boxes and selections, overlaid by <paramref name="fields"/> (keys: a field's id or the end of its name; a null value leaves the field out, as an unticked box).
        /// A button is posted by naming it in the fields; a link button or other __doPostBack control by <paramref name="target"/>.
        /// </summary>
        public string PostBack(string target, IDictionary<string, string> fields)
        {
            var action = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=\"([^\"]*)\"").Groups[1].Value);
            var request = new HttpRequestMessage(HttpMethod.Post, new Uri(new Uri(Url), action)) { Content = new FormUrlEncodedContent(Form(target, fields)) };
            return Send(request);
        }

        /// <summary>The fields that a postback of the current page sends (see <see cref="PostBack"/>).</summary>
        public Dictionary<string, string> Form(string target, IDictionary<string, string> fields)
        {
            var form = new Dictionary<string, string>();
            foreach (Match m in Regex.Matches(Html, "<input[^>]*type=\"hidden\"[^>]*>"))
            {
                form[Attribute(m.Value, "name")] = WebUtility.HtmlDecode(Attribute(m.Value, "value") ?? "");
            }
            foreach (Match m in Regex.Matches(Html, "<input[^>]*type=\"(?:text|password|checkbox|radio)\"[^>]*>"))
            {
                var isBox = m.Value.Contains("type=\"checkbox\"") || m.Value.Contains("type=\"radio\"");
                if ((!isBox || m.Value.Contains("checked=\"checked\"")) && Attribute(m.Value, "name") != null)
                {
                    form[Attribute(m.Value, "name")] = WebUtility.HtmlDecode(Attribute(m.Value, "value") ?? (isBox ? "on" : ""));
                }
            }
            foreach (Match m in Regex.Matches(Html, "<textarea[^>]*name=\"([^\"]+)\"[^>]*>(.*?)</textarea>", RegexOptions.Singleline))
            {
                form[m.Groups[1].Value] = WebUtility.HtmlDecode(m.Groups[2].Value.TrimStart('\r', '\n'));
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
            if (fields != null)
            {
                foreach (var field in fields)
                {
                    if (field.Value == null) form.Remove(Name(field.Key)); else form[Name(field.Key)] = field.Value;
                }
            }
            if (target != null)
            {
                form["__EVENTTARGET"] = Name(target);
                form["__EVENTARGUMENT"] = "";
            }
            return form;
        }

        /// <summary>The full name of the form field or postback target whose name ends with the given id.</summary>
        public string Name(string id)
        {
            var match = Regex.Match(Html, "(?:name=\"|__doPostBack\\(&#39;|__doPostBack\\(')([^\"&']*\\$" + Regex.Escape(id) + ")[\"&']");
            if (!match.Success)
            {
                match = Regex.Match(Html, "WebForm_PostBackOptions\\(&quot;([^&]*\\$" + Regex.Escape(id) + ")&quot;");
            }
            return match.Success ? match.Groups[1].Value : id;
        }

        private string Send(HttpRequestMessage request, CancellationToken cancel = default(CancellationToken))
        {
            using (var response = _http.SendAsync(request, cancel).Result)
            {
                StatusCode = response.StatusCode;
                Url = response.RequestMessage.RequestUri.ToString();
                Html = response.Content.ReadAsStringAsync().Result;
                return Html;
            }
        }

        private static string Attribute(string tag, string name)
        {
            var m = Regex.Match(tag, "\\b" + name + "=\"([^\"]*)\"");
            return m.Success ? m.Groups[1].Value : null;
        }

        /// <summary>The folder of the checkout (where site.sh is).</summary>
        public static string RepositoryRoot()
        {
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (dir != null && !File.Exists(Path.Combine(dir.FullName, "site.sh"))) dir = dir.Parent;
            return dir == null ? null : dir.FullName;
        }

        /// <summary>The site's build folder, build/$BuildTag (its mail/ folder holds the mail the site sent).</summary>
        public static string BuildFolder()
        {
            return Path.Combine(RepositoryRoot(), "build", Environment.GetEnvironmentVariable("BuildTag") ?? "");
        }
    }
}
