// Stand-in for the platform's portal group controller: groups share the master portal's users. A
// portal that joins a group hands its users to the master portal; a portal that leaves may get a
// copy of the group's users back. Each user moved or copied is reported to the callback.
using System.Collections.Generic;
using System.Linq;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Portals.Data;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Entities.Portals
{
    public partial class PortalGroupController : IPortalGroupController
    {
        private readonly IDataService _dataService;
        private readonly IPortalController _portalController;

        public PortalGroupController(IDataService dataService, IPortalController portalController)
        {
            _dataService = dataService;
            _portalController = portalController;
        }

        public int AddPortalGroup(PortalGroupInfo portalGroup)
        {
            Requires.NotNull("portalGroup", portalGroup);
            portalGroup.PortalGroupId = _dataService.AddPortalGroup(portalGroup, UserController.GetCurrentUserInfo().UserID);
            // The master portal is the group's first member.
            SetPortalGroup(portalGroup.MasterPortalId, portalGroup.PortalGroupId);
            return portalGroup.PortalGroupId;
        }

        public void AddPortalToGroup(PortalInfo portal, PortalGroupInfo portalGroup, UserCopiedCallback callback)
        {
            Requires.NotNull("portal", portal);
            Requires.NotNull("portalGroup", portalGroup);
            PortalInfo master = _portalController.GetPortal(portalGroup.MasterPortalId);
            // The portal's users move to the master portal, whose users the group shares.
            CopyUsers(portal, master, portal.PortalName, true, callback);
            // Only the Portals row changes here: the passed portal object keeps its old
            // PortalGroupID and no cache is cleared, whereas the platform sets the property on the
            // object, saves it through the portal controller and clears its cache.
            SetPortalGroup(portal.PortalID, portalGroup.PortalGroupId);
        }

        public void DeletePortalGroup(PortalGroupInfo portalGroup)
        {
            Requires.NotNull("portalGroup", portalGroup);
            SetPortalGroup(portalGroup.MasterPortalId, -1);
            _dataService.DeletePortalGroup(portalGroup);
        }

        public IEnumerable<PortalGroupInfo> GetPortalGroups()
        {
            return CBO.FillCollection<PortalGroupInfo>(_dataService.GetPortalGroups());
        }

        public IEnumerable<PortalInfo> GetPortalsByGroup(int portalGroupId)
        {
            return _portalController.GetPortals().Cast<PortalInfo>().Where(p => p.PortalGroupID == portalGroupId);
        }

        public void RemovePortalFromGroup(PortalInfo portal, PortalGroupInfo portalGroup, bool copyUsers, UserCopiedCallback callback)
        {
            Requires.NotNull("portal", portal);
            Requires.NotNull("portalGroup", portalGroup);
            SetPortalGroup(portal.PortalID, -1);
            if (copyUsers)
            {
                PortalInfo master = _portalController.GetPortal(portalGroup.MasterPortalId);
                CopyUsers(master, portal, portal.PortalName, false, callback);
            }
        }

        public void UpdatePortalGroup(PortalGroupInfo portalGroup)
        {
            Requires.NotNull("portalGroup", portalGroup);
            _dataService.UpdatePortalGroup(portalGroup, UserController.GetCurrentUserInfo().UserID);
        }

        private static void SetPortalGroup(int portalId, int portalGroupId)
        {
            DataProvider.Instance().Execute("UPDATE Portals SET PortalGroupID = @p1 WHERE PortalID = @p0", portalId, portalGroupId);
        }

        private static void CopyUsers(PortalInfo source, PortalInfo target, string portalName, bool move, UserCopiedCallback callback)
        {
            var users = new List<KeyValuePair<int, string>>();
            using (var dr = DataProvider.Instance().Query(
                "SELECT u.UserID, u.Username FROM UserPortals up JOIN Users u ON u.UserID = up.UserId WHERE up.PortalId = @p0 ORDER BY u.UserID", source.PortalID))
            {
                while (dr.Read())
                {
                    users.Add(new KeyValuePair<int, string>(dr.GetInt32(0), dr.GetString(1)));
                }
            }
            int userNo = 0;
            foreach (var user in users)
            {
                DataProvider.Instance().Execute(
                    "INSERT INTO UserPortals (UserId, PortalId, Authorised, CreatedDate) SELECT UserId, @p1, Authorised, NOW() FROM UserPortals " +
                    "WHERE UserId = @p0 AND PortalId = @p2 AND NOT EXISTS (SELECT 1 FROM UserPortals x WHERE x.UserId = @p0 AND x.PortalId = @p1)",
                    user.Key, target.PortalID, source.PortalID);
                if (move)
                {
                    DataProvider.Instance().Execute("DELETE FROM UserPortals WHERE UserId = @p0 AND PortalId = @p1", user.Key, source.PortalID);
                }
                if (callback != null)
                {
                    var e = new UserCopiedEventArgs {PortalName = portalName, TotalUsers = users.Count, UserName = user.Value, UserNo = ++userNo};
                    callback(e);
                    if (e.Cancel)
                    {
                        break;
                    }
                }
            }
        }
    }
}
