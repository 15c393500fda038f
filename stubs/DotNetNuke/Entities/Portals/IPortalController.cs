// Stand-in for the platform's portal controller contract.
using System.Collections;

namespace DotNetNuke.Entities.Portals
{
    public partial interface IPortalController
    {
        PortalInfo GetPortal(int PortalId);

        ArrayList GetPortals();
    }
}
