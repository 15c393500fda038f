namespace DotNetNuke.Professional.DocumentLibrary
{
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Validator class for upload extensions: the module's own list narrowed to the host's list
    /// </summary>
    public static partial class FileExtensionValidator
    {
        /// <summary>
        /// Keeps the module's extensions that the host also allows, written without their leading dot.
        /// </summary>
        public static List<string> JoinStringLists(List<string> moduleExtensions, IEnumerable<string> hostExtensions)
        {
            var host = new HashSet<string>(hostExtensions.Select(e => e.Trim().TrimStart('.').ToLowerInvariant()));
            return moduleExtensions.Select(e => e.Trim().TrimStart('.').ToLowerInvariant()).Where(host.Contains).ToList();
        }
    }
}
