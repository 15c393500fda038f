// Stand-in for the platform's request helpers: the tab and module a Web API call is about, from the TabId/ModuleId headers or query.
using System.Linq;
using System.Net.Http;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;

namespace DotNetNuke.Web.Api
{
    public static partial class HttpRequestMessageExtensions
    {
        public static int FindTabId(this HttpRequestMessage request)
        {
            return FindInt(request, "TabId");
        }

        public static int FindModuleId(this HttpRequestMessage request)
        {
            return FindInt(request, "ModuleId");
        }

        public static ModuleInfo FindModuleInfo(this HttpRequestMessage request)
        {
            var tabId = request.FindTabId();
            var moduleId = request.FindModuleId();
            if (moduleId == Null.NullInteger || tabId == Null.NullInteger)
            {
                return null;
            }
            return ModuleController.Instance.GetModule(moduleId, tabId, false);
        }

        private static int FindInt(HttpRequestMessage request, string name)
        {
            System.Collections.Generic.IEnumerable<string> values;
            string value = request.Headers.TryGetValues(name, out values) ? values.FirstOrDefault() : null;
            if (string.IsNullOrEmpty(value))
            {
                value = request.GetQueryNameValuePairs().Where(p => string.Equals(p.Key, name, System.StringComparison.OrdinalIgnoreCase)).Select(p => p.Value).FirstOrDefault();
            }
            int id;
            return int.TryParse(value, out id) ? id : Null.NullInteger;
        }
    }
}
