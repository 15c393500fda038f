// Stand-in for the platform's EventLogController (part 012's members): writes entries to the EventLog table.
using System;
using DotNetNuke.Data;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Services.Log.EventLog
{
    public partial class EventLogController
    {
        /// <summary>
        /// Only eight log types exist in this stub; the platform's EventLogType has many more.
        /// </summary>
        public enum EventLogType
        {
            USER_CREATED,
            USER_DELETED,
            LOGIN_SUCCESS,
            LOGIN_FAILURE,
            PASSWORD_SENT_SUCCESS,
            PASSWORD_SENT_FAILURE,
            ADMIN_ALERT,
            HOST_ALERT
        }

        public void AddLog(LogInfo logInfo)
        {
            DataProvider.Instance().Execute(
                "INSERT INTO EventLog (LogGUID, LogTypeKey, LogUserID, LogUserName, LogPortalID, LogPortalName, LogCreateDate, LogServerName, LogProperties) VALUES (UUID(), @p0, @p1, @p2, @p3, @p4, NOW(), @p5, @p6)",
                logInfo.LogTypeKey, logInfo.LogUserID, logInfo.LogUserName, logInfo.LogPortalID, logInfo.LogPortalName, Environment.MachineName, logInfo.LogProperties.Summary);
        }

        public void AddLog(UserInfo user, PortalSettings settings, int userId, string userName, EventLogType logType)
        {
            LogInfo log = new LogInfo();
            log.LogTypeKey = logType.ToString();
            log.LogUserID = userId;
            log.LogUserName = userName;
            log.LogPortalID = settings == null ? -1 : settings.PortalId;
            log.LogPortalName = settings == null ? string.Empty : settings.PortalName;
            if (user != null)
            {
                log.AddProperty("Username", user.Username);
            }
            AddLog(log);
        }
    }
}
