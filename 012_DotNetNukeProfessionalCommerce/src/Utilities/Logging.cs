/*
 * Writes entries to the portal event log. AddLog fills a LogInfo with the caller's IP address,
 * portal and user details and an optional cause, then stores it through EventLogController.
 */
#region Usings

using DotNetNuke.Common.Utilities;
using DotNetNuke.Security;
using DotNetNuke.Services.Log.EventLog;

#endregion

namespace DotNetNuke.Professional.Commerce.Utilities
{
    public class Logging
    {
        /// <summary>
        /// Logs the event with no Cause detail.
        /// </summary>
        public static void AddLog(string ipAddress, int PortalId, string PortalName, int UserId, string Username, string LogType)
        {
            AddLog(ipAddress, PortalId, PortalName, UserId, Username, LogType, string.Empty);
        }

        /// <summary>
        /// Add an Event to the Event Log
        /// </summary>
        /// <param name="ipAddress"></param>
        /// <param name="portalId"></param>
        /// <param name="portalName"></param>
        /// <param name="userId"></param>
        /// <param name="username"></param>
        /// <param name="logType"></param>
        public static void AddLog(string ipAddress, int PortalId, string PortalName, int UserId, string Username, string LogType, string Message)
        {
            var objSecurity = new PortalSecurity();
            var wal = new EventLogController();
            var objEventLog = new LogInfo();

            objEventLog.AddProperty("IP", ipAddress);

            objEventLog.LogPortalID = PortalId;
            objEventLog.LogPortalName = PortalName;
            objEventLog.LogUserID = UserId;
            // Before logging, the username is filtered of scripting, angle brackets and markup;
            // the other fields are stored as given.
            objEventLog.LogUserName = objSecurity.InputFilter(Username, PortalSecurity.FilterFlag.NoScripting | PortalSecurity.FilterFlag.NoAngleBrackets | PortalSecurity.FilterFlag.NoMarkup);

            objEventLog.LogTypeKey = LogType;
            // An empty Message adds no 'Cause' property.
            if (!string.IsNullOrEmpty(Message))
                objEventLog.LogProperties.Add(new LogDetailInfo("Cause", Message));

            wal.AddLog(objEventLog);
        }

        /// <summary>
        /// The body is empty, so calls such as those in Email's order sender record nothing.
        /// </summary>
        public static void WriteLog(string msg)
        {
            // not in use
        }
    }
}
