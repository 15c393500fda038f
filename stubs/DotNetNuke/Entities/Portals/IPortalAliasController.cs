// Stand-in for the platform's portal alias contract.
using System.Collections.Generic;

namespace DotNetNuke.Entities.Portals
{
    public partial interface IPortalAliasController
    {
        PortalAliasCollection GetPortalAliases();
        IEnumerable<PortalAliasInfo> GetPortalAliasesByPortalId(int portalId);
    }
}
