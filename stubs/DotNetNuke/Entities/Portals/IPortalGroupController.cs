// Stand-in for the platform's portal group controller contract.
using System.Collections.Generic;

namespace DotNetNuke.Entities.Portals
{
    public partial interface IPortalGroupController
    {
        int AddPortalGroup(PortalGroupInfo portalGroup);

        void AddPortalToGroup(PortalInfo portal, PortalGroupInfo portalGroup, UserCopiedCallback callback);

        void DeletePortalGroup(PortalGroupInfo portalGroup);

        IEnumerable<PortalGroupInfo> GetPortalGroups();

        IEnumerable<PortalInfo> GetPortalsByGroup(int portalGroupId);

        void RemovePortalFromGroup(PortalInfo portal, PortalGroupInfo portalGroup, bool copyUsers, UserCopiedCallback callback);

        void UpdatePortalGroup(PortalGroupInfo portalGroup);
    }
}
