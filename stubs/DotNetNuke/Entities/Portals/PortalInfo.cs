// Stand-in for the platform's PortalInfo: one portal (Portals table).
using System;

namespace DotNetNuke.Entities.Portals
{
    [Serializable]
    public partial class PortalInfo
    {
        public int PortalID { get; set; }
        public string PortalName { get; set; }
        public string HomeDirectory { get; set; }
        public string Email { get; set; }
        public int AdministratorId { get; set; }
        public int AdministratorRoleId { get; set; }
        public string AdministratorRoleName { get; set; }
        public int RegisteredRoleId { get; set; }
        public int HomeTabId { get; set; }
        public int LoginTabId { get; set; }
        public int UserRegistration { get; set; }
        public string DefaultLanguage { get; set; }

        public int PortalId
        {
            get { return PortalID; }
        }
    }
}
