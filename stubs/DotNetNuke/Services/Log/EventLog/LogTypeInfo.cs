// Stand-in for the platform's LogTypeInfo: a kind of event log entry (table EventLogTypes).
namespace DotNetNuke.Services.Log.EventLog
{
    public partial class LogTypeInfo
    {
        public string LogTypeKey { get; set; }
        public string LogTypeFriendlyName { get; set; }
        public string LogTypeDescription { get; set; }
        public string LogTypeCSSClass { get; set; }
    }
}
