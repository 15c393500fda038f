// Stand-in for the platform's ModuleControlInfo: one control (key, source, title, access level) of a module definition.
using System;
using DotNetNuke.Security;

namespace DotNetNuke.Entities.Modules
{
    [Serializable]
    public partial class ModuleControlInfo
    {
        public int ModuleControlID { get; set; }
        public int ModuleDefID { get; set; }
        public string ControlKey { get; set; }
        public string ControlTitle { get; set; }
        public string ControlSrc { get; set; }
        public SecurityAccessLevel ControlType { get; set; }
        public int ViewOrder { get; set; }
    }
}
