// Stand-in for the platform's IActionable: a module control that offers actions to its container.
using DotNetNuke.Entities.Modules.Actions;

namespace DotNetNuke.Entities.Modules
{
    public partial interface IActionable
    {
        ModuleActionCollection ModuleActions { get; }
    }
}
