// Stand-in for the platform's ITabController: the instance face of TabController.
namespace DotNetNuke.Entities.Tabs
{
    public partial interface ITabController
    {
        TabInfo GetTab(int tabId, int portalId);
        TabInfo GetTab(int tabId, int portalId, bool ignoreCache);
    }
}
