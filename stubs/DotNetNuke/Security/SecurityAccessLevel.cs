// Stand-in for the platform's SecurityAccessLevel: who may use a module control (ModuleControls.ControlType).
namespace DotNetNuke.Security
{
    public enum SecurityAccessLevel
    {
        ControlPanel = -3,
        SkinObject = -2,
        Anonymous = -1,
        View = 0,
        Edit = 1,
        Admin = 2,
        Host = 3,
        ViewPermissions = 4
    }
}
