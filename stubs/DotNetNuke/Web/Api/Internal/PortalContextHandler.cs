// Stand-in for the platform's Web API request context: the request's portal (by alias) with the tab that the call names
// (TabId header or query) becomes the current portal settings, as pages have them.
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Web.Api.Internal
{
    public partial class PortalContextHandler : DelegatingHandler
    {
        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            var context = HttpContext.Current;
            if (context != null && PortalController.GetCurrentPortalSettings() == null)
            {
                var alias = PortalController.GetPortalAliasByRequest(context.Request);
                if (alias != null)
                {
                    context.Items["PortalSettings"] = new PortalSettings(request.FindTabId(), alias);
                }
            }
            return base.SendAsync(request, cancellationToken);
        }
    }
}
