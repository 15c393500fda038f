// Stand-in for the platform's start of the scheduler: starts it with the web application (web.config httpModules).
using System.Web;

namespace DotNetNuke.Services.Scheduling
{
    public partial class SchedulerModule : IHttpModule
    {
        public void Init(HttpApplication application)
        {
            SchedulingProvider.Instance().Start();
        }

        public void Dispose()
        {
        }
    }
}
