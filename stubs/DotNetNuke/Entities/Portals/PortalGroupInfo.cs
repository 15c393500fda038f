// Stand-in for the platform's portal group: portals that share the master portal's users.
using System;
using System.ComponentModel.DataAnnotations;

namespace DotNetNuke.Entities.Portals
{
    [Serializable]
    public partial class PortalGroupInfo
    {
        public PortalGroupInfo()
        {
            PortalGroupId = -1;
            MasterPortalId = -1;
        }

        public int PortalGroupId { get; set; }

        [Required]
        public string PortalGroupName { get; set; }

        public string PortalGroupDescription { get; set; }

        public string AuthenticationDomain { get; set; }

        public int MasterPortalId { get; set; }
    }
}
