// Stand-in for the platform's start of the application and of each request (its Global.asax and URL module, web.config
// httpModules): logs APPLICATION_START once the application starts, and puts the portal settings of the request's alias
// into HttpContext.Items["PortalSettings"] at the start of every request.
using System.Web;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Services.Log.EventLog;

namespace DotNetNuke.Common
{
    public partial class ApplicationModule : IHttpModule
    {
        private static readonly object started = new object();
        private static bool isStarted;

        public void Init(HttpApplication application)
        {
            lock (started)
            {
                if (!isStarted)
                {
                    isStarted = true;
                    new LogController().AddLog(new LogInfo { LogTypeKey = "APPLICATION_START" });
                }
            }
            application.BeginRequest += (sender, e) => PortalController.GetCurrentPortalSettings();
        }

        public void Dispose()
        {
        }
    }
}
