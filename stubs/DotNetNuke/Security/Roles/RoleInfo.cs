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
            RoleGroupID = -1;
            RoleName = "";
            Description = "";
        }

        public int RoleID { get; set; }
        public int PortalID { get; set; }
        public int RoleGroupID { get; set; }
        public string RoleName { get; set; }
        public string Description { get; set; }
        public bool IsPublic { get; set; }
        public bool AutoAssignment { get; set; }
        public float ServiceFee { get; set; }
        public string BillingFrequency { get; set; }
        public int BillingPeriod { get; set; }
        public float TrialFee { get; set; }
        public string TrialFrequency { get; set; }
        public int TrialPeriod { get; set; }
        public string RSVPCode { get; set; }
        public string IconFile { get; set; }
    }
}
