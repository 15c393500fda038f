// Stand-in for the platform's Web API filter that checks the caller's access level to the module the request names.
using System;
using System.Net;
using System.Net.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions;

namespace DotNetNuke.Web.Api
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = false, Inherited = true)]
    public partial class DorvatorModuleAuthorizeAttribute : AuthorizationFilterAttribute
    {
        public DorvatorModuleAuthorizeAttribute()
        {
            AccessLevel = SecurityAccessLevel.Host;
        }

        public SecurityAccessLevel AccessLevel { get; set; }

        public override void OnAuthorization(HttpActionContext actionContext)
        {
            var module = actionContext.Request.FindModuleInfo();
            if (module == null || !ModulePermissionController.HasModuleAccess(AccessLevel, Null.NullString, module))
            {
                actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.Unauthorized, "Authorization has been denied for this request.");
            }
        }
    }
}
