// Stand-in for the platform's ProfileController, part 007's member: the portal's profile properties (none are deleted here).
namespace DotNetNuke.Entities.Profile
{
    public partial class ProfileController
    {
        public static ProfilePropertyDefinitionCollection GetPropertyDefinitionsByPortal(int portalId, bool clone, bool includeDeleted)
        {
            return GetPropertyDefinitionsByPortal(portalId);
        }
    }
}
