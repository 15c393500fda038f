// Stand-in for the platform's path helper: folder paths use "/" and end with it ("" is the root).
namespace DotNetNuke.Services.FileSystem
{
    public partial class PathUtils
    {
        private static readonly PathUtils instance = new PathUtils();

        public static PathUtils Instance
        {
            get { return instance; }
        }

        public virtual string FormatFolderPath(string folderPath)
        {
            string path = (folderPath ?? "").Replace('\\', '/').Trim('/');
            return path.Length == 0 ? "" : path + "/";
        }
    }
}
