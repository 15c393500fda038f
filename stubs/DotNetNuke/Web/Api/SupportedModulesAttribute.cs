// Stand-in for the platform's Web API filter that accepts only requests whose module is one of the named desktop modules.
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;
using DotNetNuke.Entities.Modules;

namespace DotNetNuke.Web.Api
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = false, Inherited = true)]
    public partial class SupportedModulesAttribute : AuthorizationFilterAttribute
    {
        private readonly string[] _supportedModules;

        public SupportedModulesAttribute(string supportedModules)
        {
            _supportedModules = supportedModules.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(m => m.Trim()).ToArray();
        }

        public override void OnAuthorization(HttpActionContext actionContext)
        {
            var module = actionContext.Request.FindModuleInfo();
            if (module == null || !_supportedModules.Contains(module.ModuleName, StringComparer.OrdinalIgnoreCase))
            {
                actionContext.Response = actionContext.Request.CreateErrorResponse(HttpStatusCode.Unauthorized, "This module is not supported by the service.");
            }
        }
    }
}
