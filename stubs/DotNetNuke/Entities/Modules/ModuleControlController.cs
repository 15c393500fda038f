// Stand-in for the platform's ModuleControlController: the controls of a module definition.
using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Modules
{
    public partial class ModuleControlController
    {
        public static ModuleControlInfo GetModuleControlByControlKey(string controlKey, int moduleDefID)
        {
            return CBO.FillObject<ModuleControlInfo>(DataProvider.Instance().Query(
                "SELECT * FROM ModuleControls WHERE ControlKey = @p0 AND (ModuleDefID = @p1 OR (@p1 = -1 AND ModuleDefID IS NULL)) ORDER BY ModuleControlID", controlKey ?? "", moduleDefID));
        }

        public static Dictionary<string, ModuleControlInfo> GetModuleControlsByModuleDefinitionID(int moduleDefID)
        {
            var controls = new Dictionary<string, ModuleControlInfo>();
            // Reads the table on every call, whereas the platform serves module controls from its
            // data cache.
            foreach (var control in CBO.FillCollection<ModuleControlInfo>(DataProvider.Instance().Query("SELECT * FROM ModuleControls WHERE ModuleDefID = @p0 ORDER BY ViewOrder, ModuleControlID", moduleDefID)))
            {
                if (!controls.ContainsKey(control.ControlKey ?? "")) controls.Add(control.ControlKey ?? "", control);
            }
            return controls;
        }
    }
}
