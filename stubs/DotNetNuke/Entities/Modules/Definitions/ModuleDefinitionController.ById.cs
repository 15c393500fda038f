// Stand-in for the platform's ModuleDefinitionController (part 021): a definition by id.
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Modules.Definitions
{
    public partial class ModuleDefinitionController
    {
        public static ModuleDefinitionInfo GetModuleDefinitionByID(int moduleDefID)
        {
            return CBO.FillObject<ModuleDefinitionInfo>(DataProvider.Instance().Query("SELECT * FROM ModuleDefinitions WHERE ModuleDefID = @p0", moduleDefID));
        }
    }
}
