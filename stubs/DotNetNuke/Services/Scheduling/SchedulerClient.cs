// Stand-in for the platform's scheduler client: the base of a task that the scheduler runs.
using System;

namespace DotNetNuke.Services.Scheduling
{
    public abstract partial class SchedulerClient
    {
        public ScheduleHistoryItem ScheduleHistoryItem { get; set; }

        public string Status { get; set; }

        public abstract void DoWork();

        public void Progressing()
        {
            Status = "Progressing";
        }

        public void Completed()
        {
            Status = "Completed";
        }

        public void Errored(ref Exception exception)
        {
            Status = "Errored";
            ScheduleHistoryItem.AddLogNote(exception.ToString());
        }
    }
}
