// Stand-in for the platform's ClientAPI (client script helpers); part 012 imports its namespace and calls none of its members.
namespace DotNetNuke.UI.Utilities
{
    public static partial class ClientAPI
    {
    }
}
