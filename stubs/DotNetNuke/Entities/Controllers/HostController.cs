// Stand-in for the platform's HostController: host settings (HostSettings table).
using System;
using System.Collections.Generic;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Controllers
{
    public partial class HostController
    {
        private static readonly HostController instance = new HostController();

        public static HostController Instance
        {
            get { return instance; }
        }

        public Dictionary<string, string> GetSettingsDictionary()
        {
            var settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            using (var dr = DataProvider.Instance().Query("SELECT SettingName, SettingValue FROM HostSettings"))
            {
                while (dr.Read()) settings[dr.GetString(0)] = dr.IsDBNull(1) ? "" : dr.GetString(1);
            }
            return settings;
        }

        public string GetString(string key)
        {
            return GetString(key, "");
        }

        public string GetString(string key, string defaultValue)
        {
            var value = DataProvider.Instance().QueryScalar("SELECT SettingValue FROM HostSettings WHERE SettingName = @p0", key);
            return value == null || value == DBNull.Value ? defaultValue : Convert.ToString(value);
        }

        public bool GetBoolean(string key)
        {
            return GetBoolean(key, false);
        }

        public bool GetBoolean(string key, bool defaultValue)
        {
            var value = GetString(key, null);
            if (string.IsNullOrEmpty(value)) return defaultValue;
            return value == "Y" || value == "1" || value.Equals("true", StringComparison.OrdinalIgnoreCase);
        }

        public int GetInteger(string key)
        {
            return GetInteger(key, -1);
        }

        public int GetInteger(string key, int defaultValue)
        {
            int result;
            return int.TryParse(GetString(key, null), out result) ? result : defaultValue;
        }

        public void Update(string key, string value)
        {
            Update(key, value, true);
        }

        /// <summary>
        /// The clearCache argument is ignored in this stub, unlike the platform, which drops its
        /// cached host settings when it is true. Here every read queries the HostSettings table, so
        /// there is no cache to clear.
        /// </summary>
        public void Update(string key, string value, bool clearCache)
        {
            DataProvider.Instance().Execute("REPLACE INTO HostSettings (SettingName, SettingValue) VALUES (@p0, @p1)", key, value);
        }
    }
}
