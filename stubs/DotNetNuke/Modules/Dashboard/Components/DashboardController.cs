// Stand-in for the platform dashboard's controller: the registered dashboard controls (table Dashboard_Controls, made by the
// install script of part 008, the first part that registers one).
using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Modules.Dashboard.Components
{
    public partial class DashboardController
    {
        public static List<DashboardControl> GetDashboardControls(bool isEnabled)
        {
            return CBO.FillCollection<DashboardControl>(DataProvider.Instance().Query(
                "SELECT * FROM Dashboard_Controls WHERE IsEnabled = 1 OR @p0 = 0 ORDER BY ViewOrder, DashboardControlID", isEnabled));
        }
    }
}
