// Stand-in for the platform's page versioning contract of a module's business controller.
namespace DotNetNuke.Entities.Modules
{
    public partial interface IVersionable
    {
        void DeleteVersion(int moduleId, int version);
        int RollBackVersion(int moduleId, int version);
        void PublishVersion(int moduleId, int version);
        int GetPublishedVersion(int moduleId);
        int GetLatestVersion(int moduleId);
    }
}
