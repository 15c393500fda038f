/*
 * Describes one file for an integrity listing: its relative path, signed state, a type guessed
 * from its extension and location, and an optional version for assemblies. Entries can be built
 * from plain values or from a database SignedFile resolved against a root folder. The version
 * lookup searches assemblies already loaded in the current application domain. A static flag
 * shared by all instances turns the lookup off for every later entry after the first security
 * exception.
 */
using System.IO;
using System;
using DotNetNuke.Professional.FileIntegrity;
using DotNetNuke.Services.Localization;
using System.Reflection;

namespace DotNetNuke.Professional.IntegrityChecker.FileIntegrity
{
    public class FileIntegrityEntry
    {
        private static bool AttemptToLoadVersion = true;

        /// <summary>
        /// The value-based constructors default the type to File and the version to an empty
        /// string; the parameterless one also yields an empty path with Missing state.
        /// </summary>
        public FileIntegrityEntry()
            : this(string.Empty, SignedFileState.Missing, KnownFileTypes.File, string.Empty)
        {
        }

        public FileIntegrityEntry(string relativePath, SignedFileState status)
            : this(relativePath, status, KnownFileTypes.File, string.Empty)
        {
        }

        public FileIntegrityEntry(string relativePath, SignedFileState status, KnownFileTypes type)
            : this(relativePath, status, type, string.Empty)
        {
        }

        public FileIntegrityEntry(string relativePath, SignedFileState status, KnownFileTypes type, string version)
        {
            RelativePath = relativePath;
            Status = status;
            _type = type;
            Version = version;
        }

        public FileIntegrityEntry(SignedFile signedFileEntry, string resolvedRootFolder)
        {
            var entryFile = new FileInfo(Path.Combine(resolvedRootFolder, signedFileEntry.RelativePath));
            _type = DetermineTypeFromFileInfo(entryFile);
            // Only existing files classed as Assembly by extension are looked up; for example,
            // bin\Foo.dll matches a loaded assembly whose code base equals the full path or whose
            // simple name is Foo. When nothing matches, Version stays null, unlike the empty
            // string the other constructors set.
            if (AttemptToLoadVersion && _type == KnownFileTypes.Assembly && entryFile.Exists)
            {
                //if this is an assembly then find it among the loaded ones and get the version
                try
                {
                    Assembly matchingAssembly = null;
                    foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
                    {
                        if (string.Equals(assembly.CodeBase, entryFile.FullName, StringComparison.OrdinalIgnoreCase))
                        {
                            matchingAssembly = assembly;
                            break;
                        }
                        else if (string.Equals(assembly.GetName().Name, Path.GetFileNameWithoutExtension(entryFile.Name), StringComparison.OrdinalIgnoreCase))
                        {
                            matchingAssembly = assembly;
                            break;
                        }
                    }
                    if (matchingAssembly != null)
                        Version = matchingAssembly.GetName().Version.ToString();
                }
                catch (DotNetNuke.Services.Exceptions.SecurityException)
                {
                    AttemptToLoadVersion = false;
                }
                catch (System.Security.SecurityException)
                {
                    AttemptToLoadVersion = false;
                }
            }
            RelativePath = signedFileEntry.RelativePath;
            Status = signedFileEntry.State;
        }

        public string RelativePath { get; set; }

        private KnownFileTypes _type;

        public KnownFileTypes Type  { get { return _type; } set { _type = value; } }

        public string Version { get; set; }

        public SignedFileState Status { get; set; }

        /// <summary>
        /// Classification uses the lower-cased last extension. For .ascx, a case-sensitive
        /// substring test on the full path picks ModuleControl, as with
        /// C:\site\DesktopModules\News\View.ascx, while a path like C:\site\controls\Menu.ascx
        /// becomes OtherCore. Files with no extension or an unlisted one are File.
        /// </summary>
        private KnownFileTypes DetermineTypeFromFileInfo(FileInfo file)
        {
            switch (file.Extension.ToLower())
            {
                case ".dll":
                case ".exe":
                    return KnownFileTypes.Assembly;
                case ".config":
                    return KnownFileTypes.ConfigurationFile;
                case ".ascx":
                    if (file.FullName.Contains("DesktopModules") || file.FullName.Contains("admin"))
                        return KnownFileTypes.ModuleControl;
                    else
                        return KnownFileTypes.OtherCore;
                case ".resx":
                    return KnownFileTypes.ResourceFile;

                default:
                    return KnownFileTypes.File;
            }
        }
    }
}
