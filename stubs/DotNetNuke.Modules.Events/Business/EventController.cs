// Stand-in for the Events module's event controller; the list view only creates it.
namespace DotNetNuke.Modules.Events.Business
{
    public partial class EventController
    {
    }
}
