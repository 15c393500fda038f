// Stand-in for the platform's ITabModulesController: the modules placed on a tab.
using System.Collections;

namespace DotNetNuke.Entities.Tabs
{
    public partial interface ITabModulesController
    {
        ArrayList GetTabModules(TabInfo tab);
    }
}
