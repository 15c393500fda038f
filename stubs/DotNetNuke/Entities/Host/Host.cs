// Stand-in for the platform's Host: typed host settings read through HostController.
using DotNetNuke.Common;
using DotNetNuke.Entities.Controllers;

namespace DotNetNuke.Entities.Host
{
    public partial class Host
    {
        public static string GUID
        {
            get { return HostController.Instance.GetString("GUID"); }
        }

        public static Globals.PerformanceSettings PerformanceSetting
        {
            get { return (Globals.PerformanceSettings)HostController.Instance.GetInteger("PerformanceSetting", (int)Globals.PerformanceSettings.ModerateCaching); }
        }

        public static bool UseFriendlyUrls
        {
            get { return HostController.Instance.GetBoolean("UseFriendlyUrls", false); }
        }

        public static string SMTPServer
        {
            get { return HostController.Instance.GetString("SMTPServer"); }
        }

        public static string SMTPAuthentication
        {
            get { return HostController.Instance.GetString("SMTPAuthentication"); }
        }

        public static string SMTPUsername
        {
            get { return HostController.Instance.GetString("SMTPUsername"); }
        }

        public static string SMTPPassword
        {
            get { return HostController.Instance.GetString("SMTPPassword"); }
        }

        public static bool EnableSMTPSSL
        {
            get { return HostController.Instance.GetBoolean("SMTPEnableSSL", false); }
        }
    }
}
