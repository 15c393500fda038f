// Stand-in for the platform's upgrade contract of a module's business controller.
namespace DotNetNuke.Entities.Modules
{
    public partial interface IUpgradeable
    {
        string UpgradeModule(string Version);
    }
}
