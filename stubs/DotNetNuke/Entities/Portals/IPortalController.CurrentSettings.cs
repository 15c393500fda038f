// Stand-in for the platform's portal controller contract, part 002: the current request's portal settings.
namespace DotNetNuke.Entities.Portals
{
    public partial interface IPortalController
    {
        PortalSettings GetCurrentPortalSettings();
    }
}
