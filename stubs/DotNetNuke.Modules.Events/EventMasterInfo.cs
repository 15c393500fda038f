// Stand-in for the Events module's master link: the events module SubEventID and its title.
namespace DotNetNuke.Modules.Events
{
    public partial class EventMasterInfo
    {
        public int SubEventID { get; set; }

        public string SubEventTitle { get; set; }
    }
}
