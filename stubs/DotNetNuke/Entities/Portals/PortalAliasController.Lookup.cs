// Stand-in for the platform's PortalAliasController, part 018: a portal's aliases as a collection, one alias by name.
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Portals
{
    public partial class PortalAliasController
    {
        public PortalAliasCollection GetPortalAliasByPortalID(int PortalID)
        {
            var aliases = new PortalAliasCollection();
            foreach (PortalAliasInfo alias in GetPortalAliasArrayByPortalID(PortalID))
            {
                aliases[alias.HTTPAlias] = alias;
            }
            return aliases;
        }

        public static PortalAliasInfo GetPortalAliasInfo(string PortalAlias)
        {
            return CBO.FillCollection<PortalAliasInfo>(DataProvider.Instance().Query("SELECT * FROM PortalAlias WHERE HTTPAlias = @p0", PortalAlias)).FirstOrDefault();
        }
    }
}
