// Stand-in for the platform's JSON helper, handing on to Json.NET.
using Newtonsoft.Json;

namespace DotNetNuke.Common.Utilities
{
    public static partial class Json
    {
        public static string Serialize(object value)
        {
            return JsonConvert.SerializeObject(value);
        }
    }
}
