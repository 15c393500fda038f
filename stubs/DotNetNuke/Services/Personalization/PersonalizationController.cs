// Stand-in for the platform's PersonalizationController (user personalization store); part 012 imports its namespace and calls none of its members.
namespace DotNetNuke.Services.Personalization
{
    public partial class PersonalizationController
    {
    }
}
