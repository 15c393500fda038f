namespace DotNetNuke.Professional.DocumentLibrary
{
    using System.Collections.Generic;
    using DotNetNuke.Common.Utilities;
    using DotNetNuke.Entities.Host;
    using DotNetNuke.Entities.Modules;

    /// <summary>
    /// Validator class for upload extensions
    /// </summary>
    public static partial class FileExtensionValidator
    {
        /// <summary>
        /// Determines whether the specified extension is considered 
        /// valid for upload
        /// </summary>
        /// <param name="moduleId">The module id.</param>
        /// <param name="extension">The extension.</param>
        /// <returns>
        /// 	<c>true</c> if the specified extension is valid; otherwise, <c>false</c>.
        /// </returns>
        public static bool IsFileExtensionValid(int moduleId, string extension)
        {
            var whitelist = Host.AllowedExtensionWhitelist;
            var settings = new ModuleController().GetModuleSettings(moduleId);
            var allowed = (string)settings["dl_EnabledExtensions"];

            if (string.IsNullOrEmpty(allowed) || "All" == allowed)
            {
                return whitelist.IsAllowedExtension(extension);
            }

            var custom = (string)settings["dl_AllowedExtensions"];
            if (string.IsNullOrEmpty(custom))
            {
                return false;
            }

            var moduleExts = new List<string>(custom.ToLower().Split(new[] { ',' }));
            var validExts = JoinStringLists(moduleExts, whitelist.AllowedExtensions);

            return validExts.Contains(extension);
        }
    }
}
