// Stand-in for the platform's PortalInfo (part 003's additions): the portal's group (-1: none).
namespace DotNetNuke.Entities.Portals
{
    public partial class PortalInfo
    {
        private int _portalGroupId = -1;

        public int PortalGroupID
        {
            get { return _portalGroupId; }
            set { _portalGroupId = value; }
        }
    }
}
