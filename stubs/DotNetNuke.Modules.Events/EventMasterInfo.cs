// Stand-in for the Events module's master link: module ModuleID shows the events of module SubEventID.
namespace DotNetNuke.Modules.Events
{
    public partial class EventMasterInfo
    {
        public int MasterID { get; set; }

        public int ModuleID { get; set; }

        public int SubEventID { get; set; }

        public string SubEventTitle { get; set; }
    }
}
