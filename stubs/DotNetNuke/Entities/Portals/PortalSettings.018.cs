// Stand-in for the platform's PortalSettings, part 018: outside a request the default alias is the portal's primary alias.
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Portals
{
    public partial class PortalSettings
    {
        private static string PrimaryAlias(int portalId)
        {
            return (string)DataProvider.Instance().QueryScalar("SELECT HTTPAlias FROM PortalAlias WHERE PortalID = @p0 ORDER BY IsPrimary DESC, PortalAliasID LIMIT 1", portalId) ?? "";
        }
    }
}
