// Stand-in for the platform's folder contract: a folder of a portal, kept by a folder mapping.
namespace DotNetNuke.Services.FileSystem
{
    public partial interface IFolderInfo
    {
        int FolderID { get; }

        int PortalID { get; }

        string FolderPath { get; }

        string FolderName { get; }

        int FolderMappingID { get; }
    }
}
