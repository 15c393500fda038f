// Stand-in for the platform's PortalAliasController, part 002: its contract (all aliases, a portal's aliases).
using System.Collections.Generic;
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Portals
{
    public partial class PortalAliasController : IPortalAliasController
    {
        private static readonly PortalAliasController instance = new PortalAliasController();

        public static IPortalAliasController Instance
        {
            get { return instance; }
        }

        public PortalAliasCollection GetPortalAliases()
        {
            var aliases = new PortalAliasCollection();
            // This stub queries the PortalAlias table on every call, whereas the platform serves
            // this collection from its data cache.
            foreach (var alias in CBO.FillCollection<PortalAliasInfo>(DataProvider.Instance().Query("SELECT * FROM PortalAlias ORDER BY PortalAliasID")))
            {
                aliases[alias.HTTPAlias] = alias;
            }
            return aliases;
        }

        public IEnumerable<PortalAliasInfo> GetPortalAliasesByPortalId(int portalId)
        {
            return GetPortalAliasArrayByPortalID(portalId).Cast<PortalAliasInfo>().ToList();
        }
    }
}
