// Stand-in for the platform's AuthenticationController (authentication systems); part 012 imports its namespace and calls none of its members.
namespace DotNetNuke.Services.Authentication
{
    public static partial class AuthenticationController
    {
    }
}
