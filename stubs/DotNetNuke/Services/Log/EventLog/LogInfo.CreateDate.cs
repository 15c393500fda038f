// Stand-in for the platform's LogInfo (part 014's member): when the entry was written.
using System;

namespace DotNetNuke.Services.Log.EventLog
{
    public partial class LogInfo
    {
        public DateTime LogCreateDate { get; set; }
    }
}
