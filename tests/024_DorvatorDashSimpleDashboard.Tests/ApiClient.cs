using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;

namespace SiteTests
{
    /// <summary>A caller of the running site (SITE_URL): keeps its cookies, signs in through the login page, calls pages and Web API.</summary>
    public class ApiClient
    {
        public static readonly string SiteUrl = (Environment.GetEnvironmentVariable("SITE_URL") ?? "http://127.0.0.1:8080/").TrimEnd('/') + "/";
        private readonly CookieContainer _cookies = new CookieContainer();
        private readonly HttpClient _http;

        public ApiClient()
        {
            _http = new HttpClient(new HttpClientHandler { CookieContainer = _cookies }) { BaseAddress = new Uri(SiteUrl), Timeout = TimeSpan.FromMinutes(3) };
        }

        public HttpStatusCode Status { get; private set; }
        public string Body { get; private set; }

        public static ApiClient SignedIn(string user, string password)
        {
            var client = new ApiClient();
            client.Get("Default.aspx?ctl=Login");
            var form = new Dictionary<string, string>();
            foreach (Match m in Regex.Matches(client.Body, "<input[^>]*type=\"hidden\"[^>]*>"))
            {
                form[Attribute(m.Value, "name")] = WebUtility.HtmlDecode(Attribute(m.Value, "value") ?? "");
            }
            form[client.FieldName("txtUsername")] = user;
            form[client.FieldName("txtPassword")] = password;
            form[client.FieldName("cmdLogin")] = "Login";
            var action = WebUtility.HtmlDecode(Regex.Match(client.Body, "<form[^>]*action=\"([^\"]*)\"").Groups[1].Value);
            client.Send(new HttpRequestMessage(HttpMethod.Post, new Uri(new Uri(SiteUrl + "Default.aspx"), action)) { Content = new FormUrlEncodedContent(form) });
            return client;
        }

        /// <summary>Posts the current page back: hidden fields, the given fields (by id) and the link button (by id) as event target.</summary>
        public string PostBack(string pageUrl, string target, IDictionary<string, string> fields)
        {
            var form = new Dictionary<string, string>();
            foreach (Match m in Regex.Matches(Body, "<input[^>]*type=\"hidden\"[^>]*>"))
            {
                form[Attribute(m.Value, "name")] = WebUtility.HtmlDecode(Attribute(m.Value, "value") ?? "");
            }
            foreach (var field in fields)
            {
                form[FieldName(field.Key)] = field.Value;
            }
            form["__EVENTTARGET"] = Regex.Match(Body, "__doPostBack\\(&#39;([^&]*\\$" + Regex.Escape(target) + ")&#39;|__doPostBack\\('([^']*\\$" + Regex.Escape(target) + ")'")
                                         .Groups.Cast<Group>().Skip(1).First(g => g.Success).Value;
            form["__EVENTARGUMENT"] = "";
            return Send(new HttpRequestMessage(HttpMethod.Post, pageUrl) { Content = new FormUrlEncodedContent(form) });
        }

        public string Get(string url, IDictionary<string, string> headers = null)
        {
            return Send(Request(HttpMethod.Get, url, headers));
        }

        public string PostJson(string url, string json, IDictionary<string, string> headers = null)
        {
            var request = Request(HttpMethod.Post, url, headers);
            request.Content = new StringContent(json ?? "", Encoding.UTF8, "application/json");
            return Send(request);
        }

        /// <summary>Headers of a Web API call about a module: its tab and module, and the anti-forgery token that its page gave as a cookie.</summary>
        public IDictionary<string, string> ModuleHeaders(int tabId, int moduleId)
        {
            Get("Default.aspx?tabid=" + tabId);
            var token = (_cookies.GetCookies(new Uri(SiteUrl))["__RequestVerificationToken"] ?? new Cookie("t", "")).Value;
            return new Dictionary<string, string> { { "TabId", tabId.ToString() }, { "ModuleId", moduleId.ToString() }, { "RequestVerificationToken", token } };
        }

        private static HttpRequestMessage Request(HttpMethod method, string url, IDictionary<string, string> headers)
        {
            var request = new HttpRequestMessage(method, url);
            if (headers != null)
            {
                foreach (var header in headers) request.Headers.Add(header.Key, header.Value);
            }
            return request;
        }

        private string Send(HttpRequestMessage request)
        {
            using (var response = _http.SendAsync(request).Result)
            {
                Status = response.StatusCode;
                Body = response.Content.ReadAsStringAsync().Result;
                return Body;
            }
        }

        private string FieldName(string id)
        {
            var match = Regex.Match(Body, "name=\"([^\"]*\\$" + Regex.Escape(id) + ")\"");
            return match.Success ? match.Groups[1].Value : id;
        }

        private static string Attribute(string tag, string name)
        {
            var m = Regex.Match(tag, "\\b" + name + "=\"([^\"]*)\"");
            return m.Success ? m.Groups[1].Value : null;
        }
    }
}
