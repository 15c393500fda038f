// Stand-in for the platform's portal group data access: the PortalGroups table.
using System.Data;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Portals.Data
{
    public partial class DataService : IDataService
    {
        public int AddPortalGroup(PortalGroupInfo portalGroup, int createdByUserId)
        {
            // This stub ignores createdByUserId, and UpdatePortalGroup ignores
            // lastModifiedByUserId; the platform passes each one to the database along with the
            // group.
            return DataProvider.Instance().Execute(
                "INSERT INTO PortalGroups (PortalGroupName, PortalGroupDescription, MasterPortalID, AuthenticationDomain) VALUES (@p0, @p1, @p2, @p3)",
                portalGroup.PortalGroupName, portalGroup.PortalGroupDescription, portalGroup.MasterPortalId, portalGroup.AuthenticationDomain);
        }

        public void DeletePortalGroup(PortalGroupInfo portalGroup)
        {
            DataProvider.Instance().Execute("DELETE FROM PortalGroups WHERE PortalGroupID = @p0", portalGroup.PortalGroupId);
        }

        public IDataReader GetPortalGroups()
        {
            return DataProvider.Instance().Query("SELECT * FROM PortalGroups ORDER BY PortalGroupName");
        }

        public void UpdatePortalGroup(PortalGroupInfo portalGroup, int lastModifiedByUserId)
        {
            DataProvider.Instance().Execute(
                "UPDATE PortalGroups SET PortalGroupName = @p1, PortalGroupDescription = @p2, AuthenticationDomain = @p3 WHERE PortalGroupID = @p0",
                portalGroup.PortalGroupId, portalGroup.PortalGroupName, portalGroup.PortalGroupDescription, portalGroup.AuthenticationDomain);
        }
    }
}
