// Stand-in for the platform's export/import contract of a module's business controller.
namespace DotNetNuke.Entities.Modules
{
    public partial interface IPortable
    {
        string ExportModule(int ModuleID);
        void ImportModule(int ModuleID, string Content, string Version, int UserID);
    }
}
