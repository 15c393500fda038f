/*
 * Registers two routes for the service controllers under the module name
 * DorvatorDash_SimpleDashboard. One ends at controller and action; the other also takes an extra p
 * segment. Controller lookup is limited to the Services namespace.
 */
using DotNetNuke.Web.Api;

namespace DorvatorDash.SimpleDashboard.Services {
    public class DashRouteMapper : IServiceRouteMapper {
        public void RegisterRoutes(IMapRoute routeManager) {
            routeManager.MapHttpRoute("DorvatorDash_SimpleDashboard", "default", "{controller}/{action}", new[] { "DorvatorDash.SimpleDashboard.Services" });
            routeManager.MapHttpRoute("DorvatorDash_SimpleDashboard", "withparam", "{controller}/{action}/{p}", new[] { "DorvatorDash.SimpleDashboard.Services" });
        }
    }
}
