// Stand-in for the platform's schedule history item: one run of a schedule item, with its log notes (table ScheduleHistory).
using System;
using System.Text;

namespace DotNetNuke.Services.Scheduling
{
    public partial class ScheduleHistoryItem : ScheduleItem
    {
        private readonly StringBuilder _logNotes = new StringBuilder();

        public ScheduleHistoryItem(ScheduleItem item)
        {
            ScheduleID = item.ScheduleID;
            TypeFullName = item.TypeFullName;
            FriendlyName = item.FriendlyName;
            TimeLapse = item.TimeLapse;
            TimeLapseMeasurement = item.TimeLapseMeasurement;
            Enabled = item.Enabled;
        }

        public int ScheduleHistoryID { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public bool Succeeded { get; set; }

        public string LogNotes
        {
            get
            {
                lock (_logNotes)
                {
                    return _logNotes.ToString();
                }
            }
        }

        public void AddLogNote(string notes)
        {
            lock (_logNotes)
            {
                _logNotes.Append(notes).Append(Environment.NewLine);
            }
        }
    }
}
