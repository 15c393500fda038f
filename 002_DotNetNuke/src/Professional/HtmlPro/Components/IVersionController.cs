/*
 * Contract for reading, adding, updating, publishing, rolling back and deleting versions of a
 * module's HTML content, keyed by module and version.
 */
using DotNetNuke.Modules.HtmlPro;

namespace DotNetNuke.Professional.HtmlPro.Components
{
    /// <summary>
    /// Versions of a module's HTML content (see <see cref="VersionController"/>).
    /// </summary>
    public interface IVersionController
    {
        HtmlTextInfo GetPublishedVersion(int moduleId);

        HtmlTextInfo GetLatestVersion(int moduleId);

        HtmlTextInfo GetVersion(int moduleId, int versionId);

        void DeleteVersion(int moduleId, int versionId);

        void PublishVersion(int moduleId, int versionId);

        HtmlTextInfo RollBackVersion(int moduleId, int versionId);

        /// <summary>
        /// The only member taking a tab ID; the module comes from the content object's ModuleID.
        /// </summary>
        HtmlTextInfo AddVersion(int tabId, HtmlTextInfo htmlContent);

        void UpdateVersion(HtmlTextInfo htmlContent);
    }
}
