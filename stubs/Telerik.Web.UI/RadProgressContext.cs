// Stand-in for Telerik.Web.UI.RadProgressContext: the progress of the current request's long task.
using System.Web;

namespace Telerik.Web.UI
{
    public partial class RadProgressContext : ProgressData
    {
        private static readonly object Key = new object();

        public static RadProgressContext Current
        {
            get
            {
                HttpContext context = HttpContext.Current;
                if (context == null)
                {
                    return new RadProgressContext();
                }
                // This stub holds the context only in the current request's items, so no other
                // request sees it. Telerik's progress area reads the context from later polling
                // requests.
                var current = context.Items[Key] as RadProgressContext;
                if (current == null)
                {
                    context.Items[Key] = current = new RadProgressContext();
                }
                return current;
            }
        }
    }
}
