// Stand-in for the platform's SecurityPolicy: does the application run with the ASP.NET hosting permission (full trust).
using System.Security;
using System.Web;

namespace DotNetNuke.Framework
{
    public partial class SecurityPolicy
    {
        public static bool HasAspNetHostingPermission()
        {
            try
            {
                new AspNetHostingPermission(AspNetHostingPermissionLevel.Unrestricted).Demand();
                return true;
            }
            catch (SecurityException)
            {
                return false;
            }
        }
    }
}
