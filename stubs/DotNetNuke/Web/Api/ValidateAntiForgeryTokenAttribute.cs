// Stand-in for the platform's Web API anti-forgery check: the RequestVerificationToken header must match the page's anti-forgery cookie.
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;

namespace DotNetNuke.Web.Api
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = false, Inherited = true)]
    public partial class ValidateAntiForgeryTokenAttribute : AuthorizationFilterAttribute
    {
        public const string CookieName = "__RequestVerificationToken";
        public const string HeaderName = "RequestVerificationToken";

        public override void OnAuthorization(HttpActionContext actionContext)
        {
            var request = actionContext.Request;
            System.Collections.Generic.IEnumerable<string> values;
            var header = request.Headers.TryGetValues(HeaderName, out values) ? values.FirstOrDefault() : null;
            var cookie = request.Headers.GetCookies(CookieName).Select(c => c[CookieName].Value).FirstOrDefault();
            // Header and cookie must be equal here; the platform passes both to ASP.NET
            // anti-forgery validation, where the two tokens differ.
            if (string.IsNullOrEmpty(header) || string.IsNullOrEmpty(cookie) || !string.Equals(header, cookie, StringComparison.Ordinal))
            {
                actionContext.Response = request.CreateErrorResponse(HttpStatusCode.Unauthorized, "The anti-forgery token is missing or invalid.");
            }
        }
    }
}
