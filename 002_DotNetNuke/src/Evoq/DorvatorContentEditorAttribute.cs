/*
 * Web API authorization filter that rejects a request with 401 unless the current user is signed
 * in and may administer the portal's active page.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security.Permissions;

namespace Evoq.Content.Library.Services.Attributes
{
    /// <summary>
    /// Lets through signed-in users who may edit the page the request names (its editors and the administrators).
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = false, Inherited = true)]
    public class DorvatorContentEditorAttribute : AuthorizationFilterAttribute
    {
        public override void OnAuthorization(HttpActionContext actionContext)
        {
            var user = UserController.Instance.GetCurrentUserInfo();
            var settings = PortalController.GetCurrentPortalSettings();
            // Denies when there is no user, the user is anonymous (UserID zero or below), no
            // portal settings are current, or the user cannot administer the active tab.
            if (user == null || user.UserID <= 0 || settings == null || !TabPermissionController.CanAdminPage(settings.ActiveTab))
            {
                // Setting Response stops the pipeline, so the action never runs; leaving it null
                // lets the request through.
                actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.Unauthorized, "Authorization has been denied for this request.");
            }
        }
    }
}
