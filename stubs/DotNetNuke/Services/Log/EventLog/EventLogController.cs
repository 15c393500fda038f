// Stand-in for the platform's event log controller (the parts add the members they call).
namespace DotNetNuke.Services.Log.EventLog
{
    public partial class EventLogController
    {
    }
}
