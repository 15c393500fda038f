// Stand-in for the platform's change control settings contract.
namespace DotNetNuke.Entities.Tabs
{
    public partial interface ITabChangeSettings
    {
        bool IsChangeControlEnabled(int portalId, int tabId);
    }
}
