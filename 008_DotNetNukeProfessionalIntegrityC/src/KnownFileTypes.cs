/*
 * File categories that FileIntegrityEntry assigns from a file's extension and path.
 */
namespace DotNetNuke.Professional.IntegrityChecker.FileIntegrity
{
    public enum KnownFileTypes
    {
        File,
        Assembly,
        ModuleControl,
        ConfigurationFile,
        ResourceFile,
        OtherCore
    }
}
