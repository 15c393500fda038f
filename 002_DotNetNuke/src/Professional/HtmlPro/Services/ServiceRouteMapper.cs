/*
 * Registers one HtmlPro route that maps {controller}/{action} to controllers in this namespace, so
 * actions such as Save are reached by name.
 */
using DotNetNuke.Web.Api;

namespace DotNetNuke.Professional.HtmlPro.Services
{
    /// <summary>
    /// Registers Api Routes for HtmlPro.
    /// </summary>
    public class ServiceRouteMapper : IServiceRouteMapper
    {
        public void RegisterRoutes(IMapRoute mapRouteManager)
        {
            mapRouteManager.MapHttpRoute("HtmlPro", "default", "{controller}/{action}", new[] { "DotNetNuke.Professional.HtmlPro.Services" });
        }
    }
}
