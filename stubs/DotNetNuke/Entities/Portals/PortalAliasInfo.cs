// Stand-in for the platform's PortalAliasInfo: an address under which a portal answers (PortalAlias table).
using System;

namespace DotNetNuke.Entities.Portals
{
    [Serializable]
    public partial class PortalAliasInfo
    {
        public int PortalAliasID { get; set; }
        public int PortalID { get; set; }
        public string HTTPAlias { get; set; }
        public bool IsPrimary { get; set; }
    }
}
