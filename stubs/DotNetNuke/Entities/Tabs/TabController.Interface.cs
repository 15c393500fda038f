// Stand-in for the platform's TabController, part 002: its instance face.
namespace DotNetNuke.Entities.Tabs
{
    public partial class TabController : ITabController
    {
    }
}
