// Stand-in for the platform's controller selection: a route finds its controller by name among the namespaces it was mapped with.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Dispatcher;
using System.Web.Routing;

namespace DotNetNuke.Web.Api.Internal
{
    public partial class NamespaceHttpControllerSelector : DefaultHttpControllerSelector
    {
        private readonly HttpConfiguration _configuration;
        private readonly Lazy<ILookup<string, Type>> _controllerTypes;

        public NamespaceHttpControllerSelector(HttpConfiguration configuration) : base(configuration)
        {
            _configuration = configuration;
            _controllerTypes = new Lazy<ILookup<string, Type>>(() =>
                configuration.Services.GetHttpControllerTypeResolver()
                    .GetControllerTypes(configuration.Services.GetAssembliesResolver())
                    .ToLookup(t => t.Name.Substring(0, t.Name.Length - ControllerSuffix.Length), StringComparer.OrdinalIgnoreCase));
        }

        public override HttpControllerDescriptor SelectController(HttpRequestMessage request)
        {
            var routeData = request.GetRouteData();
            var route = routeData == null ? null : routeData.Route;
            string[] namespaces = null;
            if (route != null && route.DataTokens != null && route.DataTokens.ContainsKey("namespaces"))
            {
                namespaces = route.DataTokens["namespaces"] as string[];
            }
            if (namespaces == null)
            {
                return base.SelectController(request);
            }
            var controllerName = GetControllerName(request);
            var type = _controllerTypes.Value[controllerName ?? string.Empty].FirstOrDefault(t => namespaces.Contains(t.Namespace));
            if (type == null)
            {
                throw new HttpResponseException(request.CreateErrorResponse(HttpStatusCode.NotFound, "Unable to locate a controller for " + request.RequestUri));
            }
            return new HttpControllerDescriptor(_configuration, controllerName, type);
        }
    }
}
