/*
 * Plays one browser visitor against the site: a single HttpClient with its own cookie container
 * carries the session from sign-in through every later request. Open signs in by replaying the
 * login page's hidden fields with the user name, password and button filled in, then loads the
 * Commerce page found in the Tabs table and reads the module id from it. Url and Html hold the
 * last page reached and its markup, and relative addresses resolve against Url. Send and Service
 * put Url back afterwards, so handler calls don't move the visitor off its page.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

namespace Commerce.Tests
{
    /// <summary>A visitor of the store on the running site (SITE_URL): keeps cookies, signs in, calls the store's pages and services.</summary>
    public class Store
    {
        /// <summary>
        /// The cookie container keeps the sign-in and cart cookies for every request this visitor
        /// makes.
        /// </summary>
        private readonly HttpClient _http = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() }) { Timeout = TimeSpan.FromMinutes(3) };

        public string Url { get; private set; }
        public string Html { get; private set; }
        public string PageUrl { get; private set; }
        public int ModuleId { get; private set; }

        /// <summary>A visitor (signed in when a user is given) on the store's page.</summary>
        public static Store Open(string user = null, string password = null)
        {
            var store = new Store();
            if (user != null)
            {
                store.Get("Default.aspx?ctl=Login");
                var form = HiddenFields(store.Html);
                // FieldName turns the bare control id into the full WebForms field name, which
                // ends in "$txtUsername".
                form[FieldName(store.Html, "txtUsername")] = user;
                form[FieldName(store.Html, "txtPassword")] = password;
                form[FieldName(store.Html, "cmdLogin")] = "Login";
                store.Post(store.Url, form);
            }
            store.PageUrl = "Default.aspx?tabid=" + SiteDatabase.Scalar("SELECT TabID FROM Tabs WHERE TabName = 'Commerce' AND PortalID = 0");
            store.Get(store.PageUrl);
            // Takes the first "ModuleId=" in the page. The assertion fails the test when the page
            // carries no store module.
            var mid = Regex.Match(store.Html, "ModuleId=(\\d+)");
            Assert.True(mid.Success, "no store module on " + store.Url);
            store.ModuleId = int.Parse(mid.Groups[1].Value);
            return store;
        }

        /// <summary>The store page with a query added.</summary>
        public string Page(string query)
        {
            // Joins the query with "&" or "?" depending on whether the page address already has a
            // query.
            return Get(PageUrl + (PageUrl.Contains("?") ? "&" : "?") + query);
        }

        public string Get(string url)
        {
            // Relative addresses resolve against the last page, or the site root before the first
            // request; an absolute address ignores the base.
            return Send(new HttpRequestMessage(HttpMethod.Get, new Uri(new Uri(Url ?? SiteClient.SiteUrl), url)));
        }

        public string Post(string url, IDictionary<string, string> form)
        {
            return Send(new HttpRequestMessage(HttpMethod.Post, new Uri(new Uri(Url ?? SiteClient.SiteUrl), url)) { Content = new FormUrlEncodedContent(form) });
        }

        public string Send(string url, HttpContent content)
        {
            // Saved because the private Send overwrites Url. Html is still replaced by the reply.
            var page = Url;
            var reply = Send(new HttpRequestMessage(HttpMethod.Post, new Uri(new Uri(Url ?? SiteClient.SiteUrl), url)) { Content = content });
            Url = page;
            return reply;
        }

        /// <summary>Calls the store's AJAX service with this visitor's session.</summary>
        public string Service(params string[] pairs)
        {
            var form = new Dictionary<string, string> { { "ModuleId", ModuleId.ToString() } };
            for (int i = 0; i + 1 < pairs.Length; i += 2) form[pairs[i]] = pairs[i + 1];
            var page = Url;
            var reply = Post(SiteClient.SiteUrl + "DesktopModules/DrameTra/Commerce/Handlers/ServiceHandler.ashx", form);
            Url = page;
            return reply;
        }

        public static Dictionary<string, string> HiddenFields(string html)
        {
            var form = new Dictionary<string, string>();
            foreach (Match m in Regex.Matches(html, "<input[^>]*type=\"hidden\"[^>]*>"))
            {
                var name = Regex.Match(m.Value, "name=\"([^\"]*)\"");
                var value = Regex.Match(m.Value, "value=\"([^\"]*)\"");
                // Inputs without a name are skipped, and a missing value posts as empty. Values
                // are HTML-decoded so they go back as a browser would send them.
                if (name.Success) form[name.Groups[1].Value] = WebUtility.HtmlDecode(value.Groups[1].Value);
            }
            return form;
        }

        public static string FieldName(string html, string id)
        {
            // The id is escaped and must follow a "$". With no match, the bare id is used as the
            // field name.
            var match = Regex.Match(html, "name=\"([^\"]*\\$" + Regex.Escape(id) + ")\"");
            return match.Success ? match.Groups[1].Value : id;
        }

        private string Send(HttpRequestMessage request)
        {
            // Blocks on the result. Redirects are followed, so RequestUri is the final address
            // reached.
            using (var response = _http.SendAsync(request).Result)
            {
                Url = response.RequestMessage.RequestUri.ToString();
                Html = response.Content.ReadAsStringAsync().Result;
                return Html;
            }
        }
    }
}
