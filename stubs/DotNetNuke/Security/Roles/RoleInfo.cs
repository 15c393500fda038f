// Stand-in for the platform's RoleInfo: a security role of a portal (Roles table).
using System;

namespace DotNetNuke.Security.Roles
{
    [Serializable]
    public partial class RoleInfo
    {
        public RoleInfo()
        {
            RoleID = -1;
            PortalID = -1;
            RoleName = "";
            Description = "";
        }

        public int RoleID { get; set; }
        public int PortalID { get; set; }
        public string RoleName { get; set; }
        public string Description { get; set; }
    }
}
