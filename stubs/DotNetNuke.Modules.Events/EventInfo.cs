// Stand-in for the Events module's event row.
using System;

namespace DotNetNuke.Modules.Events
{
    public partial class EventInfo
    {
        public int EventID { get; set; }

        public int ModuleID { get; set; }

        public DateTime EventDateBegin { get; set; }

        public DateTime EventDateEnd { get; set; }

        public DateTime EventTimeBegin { get; set; }

        public string EventName { get; set; }

        public string EventDesc { get; set; }
    }
}
