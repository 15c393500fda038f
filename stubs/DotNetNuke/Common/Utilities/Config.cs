// Stand-in for the platform's Config: the site's connection string and settings from web.config.
using System.Configuration;

namespace DotNetNuke.Common.Utilities
{
    public partial class Config
    {
        /// <summary>
        /// Fixed to SiteSqlServer here, whereas the platform takes the name from the data
        /// provider's connectionStringName.
        /// </summary>
        public static string GetConnectionString()
        {
            return GetConnectionString("SiteSqlServer");
        }

        public static string GetConnectionString(string name)
        {
            var setting = ConfigurationManager.ConnectionStrings[name];
            return setting == null ? ConfigurationManager.AppSettings[name] : setting.ConnectionString;
        }

        public static string GetSetting(string setting)
        {
            return ConfigurationManager.AppSettings[setting];
        }
    }
}
