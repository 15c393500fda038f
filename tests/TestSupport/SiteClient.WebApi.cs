using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;

namespace TestSupport
{
    /// <summary>Web API calls (dashboard 024, HTML module 002, integrity report 008): an answer in a chosen media type, a JSON body with headers.</summary>
    public partial class SiteClient
    {
        public string Get(string url, string accept)
        {
            var request = new HttpRequestMessage(HttpMethod.Get, new Uri(new Uri(Url ?? SiteUrl), url));
            request.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue(accept));
            return Send(request);
        }

        public string PostJson(string url, string json, IDictionary<string, string> headers = null)
        {
            var request = new HttpRequestMessage(HttpMethod.Post, new Uri(new Uri(Url ?? SiteUrl), url)) { Content = new StringContent(json, Encoding.UTF8, "application/json") };
            foreach (var header in headers ?? new Dictionary<string, string>()) request.Headers.Add(header.Key, header.Value);
            return Send(request);
        }
    }
}
