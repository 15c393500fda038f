/*
 * Posts the current page back as multipart form data with one file attached. The same fields that
 * Form builds for an ordinary postback are sent as string parts. The file goes under the page's
 * full field name, and the answer replaces Html through Send.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;

namespace TestSupport
{
    public partial class SiteClient
    {
        /// <summary>Posts the current page's form back as multipart form data with one file in the file field <paramref name="fileFieldId"/>.</summary>
        public string PostBackFile(string target, IDictionary<string, string> fields, string fileFieldId, string fileName, byte[] content)
        {
            var action = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=\"([^\"]*)\"").Groups[1].Value);
            var multipart = new MultipartFormDataContent();
            foreach (var field in Form(target, fields))
            {
                multipart.Add(new StringContent(field.Value), field.Key);
            }
            // Name turns the short id into the full field name ending in '$' plus the id. When no
            // such name is found, the id is used as it is.
            multipart.Add(new ByteArrayContent(content), Name(fileFieldId), fileName);
            return Send(new HttpRequestMessage(HttpMethod.Post, new Uri(new Uri(Url), action)) { Content = multipart });
        }
    }
}
