// Stand-in for the platform's module instance context: the module control's ids, rights and URLs.
using DotNetNuke.Entities.Modules;

namespace DotNetNuke.UI.Modules
{
    public partial class ModuleInstanceContext
    {
        private readonly PortalModuleBase _module;

        public ModuleInstanceContext(PortalModuleBase module)
        {
            _module = module;
        }

        public int TabId
        {
            get { return _module.TabId; }
        }

        public int ModuleId
        {
            get { return _module.ModuleId; }
        }

        public bool IsEditable
        {
            get { return _module.IsEditable; }
        }

        public string EditUrl(string controlKey)
        {
            return _module.EditUrl(controlKey);
        }

        public string EditUrl(string keyName, string keyValue, string controlKey)
        {
            return _module.EditUrl(keyName, keyValue, controlKey);
        }
    }
}
