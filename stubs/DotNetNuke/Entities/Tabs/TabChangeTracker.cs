// Stand-in for the platform's change tracker: a module version changed on a tab under change control is recorded in the tab's
// unpublished version (tables TabVersions, TabVersionDetails), which is made when the tab has none.
using System;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Framework;

namespace DotNetNuke.Entities.Tabs
{
    public partial class TabChangeTracker : ServiceLocator<TabChangeTracker, TabChangeTracker>
    {
        public void TrackModuleModification(ModuleInfo module, int moduleVersion, int userId)
        {
            if (!TabChangeSettings.Instance.IsChangeControlEnabled(module.PortalID, module.TabID))
            {
                return;
            }
            var provider = DataProvider.Instance();
            var tabVersionId = provider.QueryScalar("SELECT TabVersionID FROM TabVersions WHERE TabID = @p0 AND IsPublished = 0 ORDER BY Version DESC LIMIT 1", module.TabID);
            if (tabVersionId == null || tabVersionId == DBNull.Value)
            {
                tabVersionId = provider.Execute(
                    "INSERT INTO TabVersions (TabID, Version, TimeStamp, IsPublished, CreatedByUserID, CreatedOnDate) " +
                    "SELECT @p0, IFNULL(MAX(Version), 0) + 1, NOW(), 0, @p1, NOW() FROM TabVersions WHERE TabID = @p0", module.TabID, userId);
            }
            provider.Execute("DELETE FROM TabVersionDetails WHERE TabVersionID = @p0 AND ModuleID = @p1", tabVersionId, module.ModuleID);
            provider.Execute(
                "INSERT INTO TabVersionDetails (TabVersionID, ModuleID, ModuleVersion, PaneName, ModuleOrder, Action, CreatedByUserID, CreatedOnDate) VALUES (@p0, @p1, @p2, @p3, @p4, 1, @p5, NOW())",
                tabVersionId, module.ModuleID, moduleVersion, module.PaneName, module.ModuleOrder, userId);
        }

        protected override Func<TabChangeTracker> GetFactory()
        {
            return () => new TabChangeTracker();
        }
    }
}
