// Stand-in for the NeatUpload library's upload module named in web.config: the request is handed on as it is.
using System.Web;

namespace DotNetNuke.Professional.Brettle.Web.NeatUpload
{
    public partial class UploadHttpModule : IHttpModule
    {
        public void Init(HttpApplication context)
        {
        }

        public void Dispose()
        {
        }
    }
}
