using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading;

namespace TestSupport
{
    /// <summary>Requests that meet the application restarting (after web.config changed): they may get no answer, and are given up after a minute.</summary>
    public partial class SiteClient
    {
        /// <summary>A postback (see <see cref="PostBack"/>) that restarts the application: null if its answer (or the page it leads to) doesn't come.</summary>
        public string PostBackRestarting(string target, IDictionary<string, string> fields)
        {
            var action = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=\"([^\"]*)\"").Groups[1].Value);
            return SendOrGiveUp(new HttpRequestMessage(HttpMethod.Post, new Uri(new Uri(Url), action)) { Content = new FormUrlEncodedContent(Form(target, fields)) });
        }

        /// <summary>Gets a page while the application restarts: a request without an answer is asked again.</summary>
        public string GetAfterRestart(string url)
        {
            return SendOrGiveUp(new HttpRequestMessage(HttpMethod.Get, new Uri(new Uri(Url ?? SiteUrl), url))) ?? Get(url);
        }

        private string SendOrGiveUp(HttpRequestMessage request)
        {
            try
            {
                using (var wait = new CancellationTokenSource(TimeSpan.FromMinutes(1)))
                {
                    return Send(request, wait.Token);
                }
            }
            catch (AggregateException)
            {
                return null;
            }
        }
    }
}
