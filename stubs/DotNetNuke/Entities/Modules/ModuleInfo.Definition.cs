// Stand-in for the platform's ModuleInfo (part 009's additions): its key and its definition.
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
            get { return ModuleDefinitionController.GetModuleDefinitionByID(ModuleDefID); }
        }
    }
}
