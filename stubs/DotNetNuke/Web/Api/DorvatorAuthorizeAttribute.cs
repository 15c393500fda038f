// Stand-in for the platform's Web API authorization: a signed-in user, in one of StaticRoles when given; [AllowAnonymous] skips it.
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Web.Api
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = false, Inherited = true)]
    public partial class DorvatorAuthorizeAttribute : AuthorizationFilterAttribute
    {
        /// <summary>Comma or semicolon separated role names; the caller needs one of them (superusers pass).</summary>
        public string StaticRoles { get; set; }

        public override void OnAuthorization(HttpActionContext actionContext)
        {
            if (actionContext.ActionDescriptor.GetCustomAttributes<AllowAnonymousAttribute>().Any()
                || actionContext.ActionDescriptor.ControllerDescriptor.GetCustomAttributes<AllowAnonymousAttribute>().Any())
            {
                return;
            }
            var user = UserController.Instance.GetCurrentUserInfo();
            if (!IsAuthorized(user))
            {
                actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.Unauthorized, "Authorization has been denied for this request.");
            }
        }

        internal bool IsAuthorized(UserInfo user)
        {
            if (user == null || user.UserID <= 0)
            {
                return false;
            }
            if (string.IsNullOrEmpty(StaticRoles) || user.IsSuperUser)
            {
                return true;
            }
            return StaticRoles.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries).Any(r => user.IsInRole(r.Trim()));
        }
    }
}
