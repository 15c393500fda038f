// Stand-in for the platform's RedirectionController (mobile redirection); part 012 imports its namespace and calls none of its members.
namespace DotNetNuke.Services.Mobile
{
    public static partial class RedirectionController
    {
    }
}
