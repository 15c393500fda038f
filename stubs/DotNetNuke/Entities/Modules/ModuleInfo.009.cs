// Stand-in for the platform's ModuleInfo (part 009's additions): its key and its definition.
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules.Definitions;

namespace DotNetNuke.Entities.Modules
{
    public partial class ModuleInfo
    {
        public int KeyID
        {
            get { return ModuleID; }
        }

        public ModuleDefinitionInfo ModuleDefinition
        {
            get { return CBO.FillObject<ModuleDefinitionInfo>(DataProvider.Instance().Query("SELECT * FROM ModuleDefinitions WHERE ModuleDefID = @p0", ModuleDefID)); }
        }
    }
}
