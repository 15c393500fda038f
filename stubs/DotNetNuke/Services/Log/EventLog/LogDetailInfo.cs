// Stand-in for the platform's LogDetailInfo: a name and value of an event log entry.
namespace DotNetNuke.Services.Log.EventLog
{
    public partial class LogDetailInfo
    {
        public LogDetailInfo()
        {
        }

        public LogDetailInfo(string name, string value)
        {
            PropertyName = name;
            PropertyValue = value;
        }

        public string PropertyName { get; set; }
        public string PropertyValue { get; set; }
    }
}
