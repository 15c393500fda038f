// Stand-in for the platform's file helpers: paths are relative to the application's folder.
using System;
using System.IO;

namespace DotNetNuke.Common.Utilities
{
    public partial class FileSystemUtils
    {
        /// <summary>Deletes each listed file or folder (folders end with a separator); returns the errors, one a line.</summary>
        public static string DeleteFiles(Array arrPaths)
        {
            var errors = string.Empty;
            foreach (string entry in arrPaths)
            {
                var path = (entry ?? string.Empty).Trim();
                if (path.Length == 0)
                {
                    continue;
                }
                var fullPath = Path.Combine(Globals.ApplicationMapPath, path.TrimStart('\\', '/').Replace('\\', Path.DirectorySeparatorChar));
                try
                {
                    if (path.EndsWith("\\") || path.EndsWith("/"))
                    {
                        if (Directory.Exists(fullPath)) Directory.Delete(fullPath, true);
                    }
                    else if (File.Exists(fullPath))
                    {
                        File.Delete(fullPath);
                    }
                }
                catch (Exception ex)
                {
                    errors += "Error: " + ex.Message + Environment.NewLine;
                }
            }
            return errors;
        }

        public static string ReadFile(string filePath)
        {
            using (var reader = new StreamReader(filePath))
            {
                return reader.ReadToEnd();
            }
        }
    }
}
