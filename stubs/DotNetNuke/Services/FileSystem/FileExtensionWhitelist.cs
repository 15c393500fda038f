// Stand-in for the platform's file extension white list: a comma separated list of extensions.
using System;
using System.Collections.Generic;
using System.Linq;

namespace DotNetNuke.Services.FileSystem
{
    public partial class FileExtensionWhitelist
    {
        private readonly List<string> _extensions;

        /// <summary>
        /// This stub also splits on semicolons and spaces, while DotNetNuke's whitelist splits its
        /// list on commas only.
        /// </summary>
        public FileExtensionWhitelist(string extensionList)
        {
            _extensions = (extensionList ?? "").Split(new[] { ',', ';', ' ' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(e => "." + e.Trim().TrimStart('.').ToLowerInvariant()).Distinct().ToList();
        }

        public IEnumerable<string> AllowedExtensions
        {
            get { return _extensions; }
        }

        public bool IsAllowedExtension(string extension)
        {
            return !string.IsNullOrEmpty(extension) && _extensions.Contains("." + extension.Trim().TrimStart('.').ToLowerInvariant());
        }
    }
}
