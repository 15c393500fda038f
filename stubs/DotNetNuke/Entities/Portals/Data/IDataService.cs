// Stand-in for the platform's portal group data access contract.
using System.Data;

namespace DotNetNuke.Entities.Portals.Data
{
    public partial interface IDataService
    {
        int AddPortalGroup(PortalGroupInfo portalGroup, int createdByUserId);

        void DeletePortalGroup(PortalGroupInfo portalGroup);

        IDataReader GetPortalGroups();

        void UpdatePortalGroup(PortalGroupInfo portalGroup, int lastModifiedByUserId);
    }
}
