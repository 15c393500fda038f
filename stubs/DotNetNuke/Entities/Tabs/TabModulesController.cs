// Stand-in for the platform's TabModulesController: the modules placed on a tab, deleted ones included.
using System.Collections;
using System.Linq;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Framework;

namespace DotNetNuke.Entities.Tabs
{
    public partial class TabModulesController : ServiceLocator<ITabModulesController, TabModulesController>, ITabModulesController
    {
        public ArrayList GetTabModules(TabInfo tab)
        {
            return new ArrayList(ModuleController.Instance.GetTabModules(tab.TabID).Values.ToList());
        }

        protected override System.Func<ITabModulesController> GetFactory()
        {
            return () => new TabModulesController();
        }
    }
}
