// Stand-in for the platform's PortalController (part 003's additions): the portal controller contract.
namespace DotNetNuke.Entities.Portals
{
    public partial class PortalController : IPortalController
    {
    }
}
