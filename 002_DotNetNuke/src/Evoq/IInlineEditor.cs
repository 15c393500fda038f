/*
 * Contract for the upload limit and upload rights of inline editing; InlineEditor supplies it
 * through a service locator.
 */
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.FileSystem;

namespace Evoq.Components.InlineEditing
{
    /// <summary>
    /// What inline editing may upload.
    /// </summary>
    public interface IInlineEditor
    {
        /// <summary>
        /// Returned in bytes.
        /// </summary>
        int GetMaxUploadFileSize();

        bool CanUploadImages(int portalId, int tabId, int moduleId, IFolderInfo folder);

        bool CanUploadToUsersFolder(int portalId, int tabId, int moduleId, UserInfo user);
    }
}
