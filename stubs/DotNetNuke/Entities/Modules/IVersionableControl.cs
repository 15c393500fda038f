// Stand-in for the platform's contract of a module control that can show a given version.
namespace DotNetNuke.Entities.Modules
{
    public partial interface IVersionableControl
    {
        void SetModuleVersion(int version);
    }
}
