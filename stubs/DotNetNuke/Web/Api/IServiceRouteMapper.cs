// Stand-in for the platform's Web API route registration contract: each module's mapper registers its routes at start.
namespace DotNetNuke.Web.Api
{
    public partial interface IServiceRouteMapper
    {
        void RegisterRoutes(IMapRoute mapRouteManager);
    }
}
