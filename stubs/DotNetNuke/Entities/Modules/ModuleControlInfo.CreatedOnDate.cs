// Stand-in for the platform's ModuleControlInfo, part 002: when the control was registered.
using System;

namespace DotNetNuke.Entities.Modules
{
    public partial class ModuleControlInfo
    {
        public DateTime CreatedOnDate { get; set; }
    }
}
