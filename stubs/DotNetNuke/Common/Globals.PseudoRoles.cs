// Stand-in for the platform's Globals (part 021): the names of the built-in pseudo roles.
namespace DotNetNuke.Common
{
    public static partial class Globals
    {
        public const string glbRoleUnauthUserName = "Unauthenticated Users";
        public const string glbRoleAllUsersName = "All Users";
    }
}
