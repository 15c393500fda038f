// Stand-in for the Events module's helper: the user's time zone and the events of a module in a date range.
using System;
using System.Collections;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Modules.Events.Business
{
    public partial class EventInfoHelper
    {
        /// <summary>The user's offset from UTC in minutes: the profile's TimeZone, else the server's.</summary>
        public int UserTimeZone
        {
            get
            {
                var user = UserController.GetCurrentUserInfo();
                var value = user == null || user.Profile == null ? null : user.Profile.GetPropertyValue("TimeZone");
                int minutes;
                return int.TryParse(value, out minutes) ? minutes : (int)TimeZoneInfo.Local.BaseUtcOffset.TotalMinutes;
            }
        }

        /// <summary>The module's events that overlap startDate to endDate (whole days), earliest first.</summary>
        public ArrayList LoadEventDateRange(int moduleId, DateTime startDate, DateTime endDate, bool getSubEvents)
        {
            return CBO.FillCollection(DataProvider.Instance().ExecuteReader("Events_EventsGetByRange", moduleId, startDate.Date, endDate.Date), typeof(EventInfo));
        }
    }
}
