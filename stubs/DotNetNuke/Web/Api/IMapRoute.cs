// Stand-in for the platform's route manager contract handed to each IServiceRouteMapper.
using System.Collections.Generic;
using System.Web.Routing;

namespace DotNetNuke.Web.Api
{
    public partial interface IMapRoute
    {
        /// <summary>Maps /DesktopModules/{moduleFolderName}/API/{url} to the controllers of the given namespaces.</summary>
        IList<Route> MapHttpRoute(string moduleFolderName, string routeName, string url, string[] namespaces);
    }
}
