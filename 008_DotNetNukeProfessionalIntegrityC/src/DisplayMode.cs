/*
 * Lists the categories a file listing can be filtered to show.
 */
namespace DotNetNuke.Professional.IntegrityChecker.FileIntegrity
{
    public enum DisplayMode
    {
        All,
        Missing,
        Modified,
        Unmodified,
    }
}
