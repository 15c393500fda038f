using System;
using System.Web.Configuration;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Services.FileSystem;

namespace Evoq.Components.InlineEditing
{
    /// <summary>
    /// Uploads from inline editing: at most the request size the site accepts, by users who may edit the module.
    /// </summary>
    public class InlineEditor : ServiceLocator<IInlineEditor, InlineEditor>, IInlineEditor
    {
        /// <summary>The largest upload in bytes: httpRuntime maxRequestLength (kilobytes, 4096 by default).</summary>
        public int GetMaxUploadFileSize()
        {
            var section = WebConfigurationManager.GetSection("system.web/httpRuntime") as HttpRuntimeSection;
            return (section == null ? 4096 : section.MaxRequestLength) * 1024;
        }

        public bool CanUploadImages(int portalId, int tabId, int moduleId, IFolderInfo folder)
        {
            return CanEdit(tabId, moduleId);
        }

        public bool CanUploadToUsersFolder(int portalId, int tabId, int moduleId, UserInfo user)
        {
            return user != null && user.UserID > 0 && CanEdit(tabId, moduleId);
        }

        private static bool CanEdit(int tabId, int moduleId)
        {
            var module = ModuleController.Instance.GetModule(moduleId, tabId, false);
            return module != null && ModulePermissionController.HasModuleAccess(SecurityAccessLevel.Edit, string.Empty, module);
        }

        protected override Func<IInlineEditor> GetFactory()
        {
            return () => new InlineEditor();
        }
    }
}
