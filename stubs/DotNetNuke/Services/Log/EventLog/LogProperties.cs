// Stand-in for the platform's LogProperties: the details of an event log entry.
using System.Collections;
using System.Text;

namespace DotNetNuke.Services.Log.EventLog
{
    public partial class LogProperties : ArrayList
    {
        public string Summary
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                foreach (LogDetailInfo detail in this)
                {
                    sb.Append(detail.PropertyName).Append(": ").Append(detail.PropertyValue).Append("; ");
                }
                return sb.ToString();
            }
        }
    }
}
