/*
 * Posts the current page back with several values chosen in a multiple-selection list. The list's
 * single value from Form is dropped, and one pair per chosen value is added under the same name. A
 * list of pairs is used because a dictionary can't hold repeated keys.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;

namespace TestSupport
{
    public partial class SiteClient
    {
        /// <summary>A postback (see <see cref="PostBack"/>) that selects several items of a multiple-selection list.</summary>
        public string PostBack(string target, IDictionary<string, string> fields, string listId, params string[] selected)
        {
            var action = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=\"([^\"]*)\"").Groups[1].Value);
            var list = Name(listId);
            var pairs = Form(target, fields).Where(p => p.Key != list).ToList();
            // With no values given, the list is left out of the post entirely.
            pairs.AddRange(selected.Select(v => new KeyValuePair<string, string>(list, v)));
            return Send(new HttpRequestMessage(HttpMethod.Post, new System.Uri(new System.Uri(Url), action)) { Content = new FormUrlEncodedContent(pairs) });
        }
    }
}
