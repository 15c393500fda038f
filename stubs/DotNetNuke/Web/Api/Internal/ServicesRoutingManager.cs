// Stand-in for the platform's service routing: at application start it finds every IServiceRouteMapper in bin and maps its
// routes under /DesktopModules/<folder>/API/ on ASP.NET Web API, with controllers picked by the route's namespaces.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Web.Http;
using System.Web.Http.Dispatcher;
using System.Web.Routing;

[assembly: PreApplicationStartMethod(typeof(DotNetNuke.Web.Api.Internal.ServicesRoutingManager), "RegisterRoutes")]

namespace DotNetNuke.Web.Api.Internal
{
    public sealed partial class ServicesRoutingManager : IMapRoute
    {
        private readonly Dictionary<string, int> _routeNameCounts = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

        public static void RegisterRoutes()
        {
            var manager = new ServicesRoutingManager();
            foreach (var mapperType in FindRouteMappers())
            {
                try
                {
                    ((IServiceRouteMapper)Activator.CreateInstance(mapperType)).RegisterRoutes(manager);
                }
                catch (Exception ex)
                {
                    System.Diagnostics.Trace.TraceError("Route mapper {0} failed: {1}", mapperType.FullName, ex);
                }
            }
            var config = GlobalConfiguration.Configuration;
            config.Services.Replace(typeof(IHttpControllerSelector), new NamespaceHttpControllerSelector(config));
            config.EnsureInitialized();
        }

        private static IEnumerable<Type> FindRouteMappers()
        {
            var bin = HttpRuntime.BinDirectory ?? AppDomain.CurrentDomain.BaseDirectory;
            foreach (var file in Directory.GetFiles(bin, "*.dll"))
            {
                Type[] types;
                try
                {
                    types = Assembly.Load(AssemblyName.GetAssemblyName(file)).GetTypes();
                }
                catch (ReflectionTypeLoadException ex)
                {
                    types = ex.Types.Where(t => t != null).ToArray();
                }
                catch (Exception)
                {
                    continue;
                }
                foreach (var type in types)
                {
                    if (typeof(IServiceRouteMapper).IsAssignableFrom(type) && type.IsClass && !type.IsAbstract)
                    {
                        yield return type;
                    }
                }
            }
        }

        public IList<Route> MapHttpRoute(string moduleFolderName, string routeName, string url, string[] namespaces)
        {
            // Route names need only be unique within a module: several modules, or one module twice, may use "default".
            var key = moduleFolderName + "-" + routeName;
            int count;
            _routeNameCounts.TryGetValue(key, out count);
            _routeNameCounts[key] = count + 1;
            var fullName = key + "-" + count;

            // Maps one route with no portal alias prefix and returns it alone, whereas the
            // platform's manager maps one route for each portal alias prefix count it finds, so
            // its list can hold several.
            var route = RouteTable.Routes.MapHttpRoute(fullName, "DesktopModules/" + moduleFolderName + "/API/" + url);
            route.DataTokens = route.DataTokens ?? new RouteValueDictionary();
            route.DataTokens["namespaces"] = namespaces;
            return new List<Route> { route };
        }
    }
}
