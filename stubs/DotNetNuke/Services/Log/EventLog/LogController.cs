// Stand-in for the platform's LogController: writes and reads the event log (tables EventLog and EventLogTypes).
using System;
using System.Collections.Generic;
using System.Data;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Services.Log.EventLog
{
    public partial class LogController
    {
        public void AddLog(LogInfo logInfo)
        {
            // This stub writes every entry; the platform first consults the log type's
            // configuration, which can turn logging of that type off.
            new EventLogController().AddLog(logInfo);
        }

        public IDictionary<string, LogTypeInfo> GetLogTypeInfoDictionary()
        {
            var types = new Dictionary<string, LogTypeInfo>();
            foreach (LogTypeInfo type in CBO.FillCollection<LogTypeInfo>(DataProvider.Instance().Query(
                "SELECT LogTypeKey, LogTypeFriendlyName, LogTypeDescription, LogTypeCSSClass FROM EventLogTypes")))
            {
                types[type.LogTypeKey] = type;
            }
            return types;
        }

        /// <summary>A page of the portal's entries and the host's (portal -1, e.g. APPLICATION_START) of one log type ("*": all),
        /// most recent first.</summary>
        public List<LogInfo> GetLogs(int portalID, string logType, int pageSize, int pageIndex, ref int totalRecords)
        {
            totalRecords = Convert.ToInt32(DataProvider.Instance().QueryScalar(
                "SELECT COUNT(*) FROM EventLog WHERE LogPortalID IN (@p0, -1) AND (@p1 = '*' OR LogTypeKey = @p1)", portalID, logType));
            var logs = new List<LogInfo>();
            using (IDataReader dr = DataProvider.Instance().Query(
                "SELECT LogTypeKey, LogUserID, LogUserName, LogPortalID, LogPortalName, LogCreateDate, LogProperties FROM EventLog " +
                "WHERE LogPortalID IN (@p0, -1) AND (@p1 = '*' OR LogTypeKey = @p1) ORDER BY LogCreateDate DESC, LogEventID DESC LIMIT @p2 OFFSET @p3",
                portalID, logType, pageSize, pageIndex * pageSize))
            {
                while (dr.Read())
                {
                    var log = new LogInfo
                                  {
                                      LogTypeKey = dr.GetString(0),
                                      LogUserID = dr.IsDBNull(1) ? -1 : dr.GetInt32(1),
                                      LogUserName = dr.IsDBNull(2) ? "" : dr.GetString(2),
                                      LogPortalID = dr.IsDBNull(3) ? -1 : dr.GetInt32(3),
                                      LogPortalName = dr.IsDBNull(4) ? "" : dr.GetString(4),
                                      LogCreateDate = dr.GetDateTime(5)
                                  };
                    // The properties are stored as their summary, "name: value; name: value; ".
                    string summary = dr.IsDBNull(6) ? "" : dr.GetString(6);
                    // The platform stores an entry's properties as XML; this stub rebuilds them
                    // from the summary text it stored.
                    foreach (string pair in summary.Split(new[] { "; " }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        int colon = pair.IndexOf(": ", StringComparison.Ordinal);
                        log.AddProperty(colon < 0 ? pair : pair.Substring(0, colon), colon < 0 ? "" : pair.Substring(colon + 2));
                    }
                    logs.Add(log);
                }
            }
            return logs;
        }
    }
}
