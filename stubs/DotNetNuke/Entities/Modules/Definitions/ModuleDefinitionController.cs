// Stand-in for the platform's ModuleDefinitionController: reads module definitions.
using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Modules.Definitions
{
    public partial class ModuleDefinitionController
    {
        public static ModuleDefinitionInfo GetModuleDefinitionByFriendlyName(string friendlyName)
        {
            return CBO.FillObject<ModuleDefinitionInfo>(DataProvider.Instance().Query("SELECT * FROM ModuleDefinitions WHERE FriendlyName = @p0 ORDER BY ModuleDefID LIMIT 1", friendlyName));
        }

        /// <summary>The definitions of a desktop module, by friendly name.</summary>
        public static Dictionary<string, ModuleDefinitionInfo> GetModuleDefinitionsByDesktopModuleID(int desktopModuleID)
        {
            var definitions = new Dictionary<string, ModuleDefinitionInfo>();
            // Queries the table on every call, whereas the platform serves module definitions from
            // its cached list.
            foreach (var definition in CBO.FillCollection<ModuleDefinitionInfo>(DataProvider.Instance().Query("SELECT * FROM ModuleDefinitions WHERE DesktopModuleID = @p0 ORDER BY ModuleDefID", desktopModuleID)))
            {
                if (!definitions.ContainsKey(definition.FriendlyName ?? "")) definitions.Add(definition.FriendlyName ?? "", definition);
            }
            return definitions;
        }
    }
}
