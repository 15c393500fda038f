// Stand-in for the platform's LogInfo: one event log entry with its properties.
namespace DotNetNuke.Services.Log.EventLog
{
    public partial class LogInfo
    {
        public LogInfo()
        {
            LogProperties = new LogProperties();
            LogPortalID = -1;
            LogUserID = -1;
        }

        public string LogTypeKey { get; set; }
        public int LogPortalID { get; set; }
        public string LogPortalName { get; set; }
        public int LogUserID { get; set; }
        public string LogUserName { get; set; }
        public LogProperties LogProperties { get; set; }

        public void AddProperty(string propertyName, string propertyValue)
        {
            LogProperties.Add(new LogDetailInfo(propertyName, propertyValue));
        }
    }
}
