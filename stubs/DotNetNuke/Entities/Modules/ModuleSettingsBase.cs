// Stand-in for the platform's ModuleSettingsBase: a module's settings control, hosted by the settings page (ctl=Module).
using System.Collections;

namespace DotNetNuke.Entities.Modules
{
    public partial class ModuleSettingsBase : PortalModuleBase
    {
        public Hashtable ModuleSettings
        {
            get { return ModuleConfiguration.ModuleSettings; }
        }

        public Hashtable TabModuleSettings
        {
            get { return ModuleConfiguration.TabModuleSettings; }
        }

        public virtual void LoadSettings()
        {
        }

        public virtual void UpdateSettings()
        {
        }
    }
}
