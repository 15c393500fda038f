// Stand-in for the platform's schedule item: a task type run by the scheduler, with its settings (tables Schedule, ScheduleItemSettings).
using System;
using System.Collections;
using System.Data;
using DotNetNuke.Data;

namespace DotNetNuke.Services.Scheduling
{
    public partial class ScheduleItem
    {
        private Hashtable _settings;

        public int ScheduleID { get; set; }
        public string TypeFullName { get; set; }
        public string FriendlyName { get; set; }
        public int TimeLapse { get; set; }
        public string TimeLapseMeasurement { get; set; }
        public bool Enabled { get; set; }

        /// <summary>
        /// A setting of the item, or null where it has none.
        /// </summary>
        public string GetSetting(string key)
        {
            if (_settings == null)
            {
                _settings = new Hashtable();
                using (IDataReader dr = DataProvider.Instance().Query("SELECT SettingName, SettingValue FROM ScheduleItemSettings WHERE ScheduleID = @p0", ScheduleID))
                {
                    while (dr.Read())
                    {
                        _settings[dr.GetString(0)] = dr.IsDBNull(1) ? string.Empty : dr.GetString(1);
                    }
                }
            }
            return (string)_settings[key];
        }

        internal static ScheduleItem Fill(IDataReader dr, ScheduleItem item)
        {
            item.ScheduleID = Convert.ToInt32(dr["ScheduleID"]);
            item.TypeFullName = Convert.ToString(dr["TypeFullName"]);
            item.FriendlyName = Convert.ToString(dr["FriendlyName"]);
            item.TimeLapse = Convert.ToInt32(dr["TimeLapse"]);
            item.TimeLapseMeasurement = Convert.ToString(dr["TimeLapseMeasurement"]);
            item.Enabled = Convert.ToBoolean(dr["Enabled"]);
            return item;
        }
    }
}
