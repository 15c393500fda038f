using System.IO;
using System.Text.RegularExpressions;
using DotNetNuke.Common;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// The folder of one Lucene index under the crawler's index path (the IndexPath setting, a
    /// path under the application). The search reads the same folders with ".out" appended.
    /// </summary>
    public abstract class IndexFolder
    {
        private readonly string _indexPath;

        protected IndexFolder(string indexPath)
        {
            _indexPath = indexPath;
        }

        protected abstract string FolderName { get; }

        public string FolderPath()
        {
            string root = Path.Combine(Globals.ApplicationMapPath, _indexPath.TrimStart('~', '/', '\\').Replace('\\', '/'));
            return Path.Combine(root, FolderName);
        }

        /// <summary>
        /// A folder name of letters, digits, '.', '-' and '_' only, so it reads the same URL-decoded.
        /// </summary>
        protected static string ToFolderName(string text)
        {
            return Regex.Replace(text.TrimEnd('/'), "[^A-Za-z0-9._-]", "_");
        }
    }
}
