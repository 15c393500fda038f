// Stand-in for the platform's callback for each user copied between portals.
namespace DotNetNuke.Entities.Portals
{
    public delegate void UserCopiedCallback(UserCopiedEventArgs e);
}
