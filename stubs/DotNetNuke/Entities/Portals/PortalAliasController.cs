// Stand-in for the platform's PortalAliasController: the addresses (PortalAlias table) of a portal.
using System.Collections;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Portals
{
    public partial class PortalAliasController
    {
        public ArrayList GetPortalAliasArrayByPortalID(int PortalID)
        {
            return CBO.FillCollection(DataProvider.Instance().Query("SELECT * FROM PortalAlias WHERE PortalID = @p0 ORDER BY IsPrimary DESC, PortalAliasID", PortalID), typeof(PortalAliasInfo));
        }
    }
}
