using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Web.Script.Serialization;

namespace TestSupport
{
    /// <summary>Callbacks of the Anthem stand-in (document library, part 021): a control method or a control event, answered as JSON.</summary>
    public partial class SiteClient
    {
        /// <summary>Sends a browser's User-Agent header from now on (pages that read Request.UserAgent need one).</summary>
        public SiteClient AsBrowser()
        {
            _http.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (X11; Linux x86_64) Firefox/115.0");
            return this;
        }

        /// <summary>The answer of the last callback: value, error, controls (client id to HTML) and script.</summary>
        public Dictionary<string, object> CallbackResult { get; private set; }

        /// <summary>Calls a [Method] of the control with the given client id, as the client script does.</summary>
        public Dictionary<string, object> Callback(string controlClientId, string method, params object[] args)
        {
            var fields = new Dictionary<string, string> { { "Anthem_CallBackType", controlClientId }, { "Anthem_CallBackMethod", method } };
            for (var i = 0; i < args.Length; i++)
            {
                fields["Anthem_CallBackArgument" + i] = args[i] is bool ? args[i].ToString().ToLowerInvariant() : Convert.ToString(args[i]);
            }
            return SendCallback(null, fields);
        }

        /// <summary>Raises the postback event of a control (a button of a grid, a link button) as a callback.</summary>
        public Dictionary<string, object> CallbackEvent(string target, IDictionary<string, string> fields = null)
        {
            return SendCallback(target, fields ?? new Dictionary<string, string>());
        }

        /// <summary>The HTML that the last callback sent back for all updated controls.</summary>
        public string CallbackHtml
        {
            get { return string.Join("", ((Dictionary<string, object>)CallbackResult["controls"]).Values.Select(v => (string)v)); }
        }

        private Dictionary<string, object> SendCallback(string target, IDictionary<string, string> fields)
        {
            var form = Form(target, fields);
            form["Anthem_CallBack"] = "true";
            var action = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=\"([^\"]*)\"").Groups[1].Value);
            var uri = new Uri(new Uri(Url), action + (action.Contains("?") ? "&" : "?") + "Anthem_CallBack=true");
            var pageHtml = Html;
            var pageUrl = Url;
            Send(new HttpRequestMessage(HttpMethod.Post, uri) { Content = new FormUrlEncodedContent(form) });
            if (!Html.TrimStart().StartsWith("{"))
            {
                // The callback was redirected: the client script goes to that page.
                CallbackResult = new Dictionary<string, object> { { "redirect", Url }, { "controls", new Dictionary<string, object>() } };
                return CallbackResult;
            }
            var answer = new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.Deserialize<Dictionary<string, object>>(Html);
            CallbackResult = answer;
            Html = Fold(pageHtml, answer);
            Url = pageUrl;
            return answer;
        }

        // The page as the client script leaves it: new hidden state, and the updated controls' HTML (their fields win).
        private static string Fold(string page, Dictionary<string, object> answer)
        {
            foreach (var name in new[] { "__VIEWSTATE", "__EVENTVALIDATION" })
            {
                var value = answer[name == "__VIEWSTATE" ? "viewState" : "eventValidation"] as string;
                if (value == null) continue;
                var input = "<input type=\"hidden\" name=\"" + name + "\" id=\"" + name + "\" value=\"" + WebUtility.HtmlEncode(value) + "\" />";
                page = Regex.IsMatch(page, "<input[^>]*id=\"" + name + "\"[^>]*>")
                    ? Regex.Replace(page, "<input[^>]*id=\"" + name + "\"[^>]*>", input.Replace("$", "$$"))
                    : page.Replace("</form>", input + "</form>");
            }
            var controls = (Dictionary<string, object>)answer["controls"];
            return page.Replace("</form>", string.Join("", controls.Values.Select(v => (string)v)) + "</form>");
        }
    }
}
