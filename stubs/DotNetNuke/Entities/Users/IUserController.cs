// Stand-in for the platform's IUserController: the instance face of UserController.
namespace DotNetNuke.Entities.Users
{
    public partial interface IUserController
    {
        UserInfo GetCurrentUserInfo();
        UserInfo GetUserById(int portalId, int userId);
    }
}
