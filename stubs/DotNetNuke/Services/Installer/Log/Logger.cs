// Stand-in for the platform's Logger (installer log); part 012 imports its namespace and calls none of its members.
namespace DotNetNuke.Services.Installer.Log
{
    public static partial class Logger
    {
    }
}
