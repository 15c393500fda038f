// Stand-in for the platform's ModuleDefinitionInfo (part 009's additions): the definition's controls by key.
using System.Collections.Generic;

namespace DotNetNuke.Entities.Modules.Definitions
{
    public partial class ModuleDefinitionInfo
    {
        private Dictionary<string, ModuleControlInfo> _moduleControls;

        public Dictionary<string, ModuleControlInfo> ModuleControls
        {
            get { return _moduleControls ?? (_moduleControls = ModuleControlController.GetModuleControlsByModuleDefinitionID(ModuleDefID)); }
        }
    }
}
