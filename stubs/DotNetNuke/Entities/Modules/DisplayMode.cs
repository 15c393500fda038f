// Stand-in for the platform's DisplayMode: which users a user list shows before a search.
namespace DotNetNuke.Entities.Modules
{
    public enum DisplayMode
    {
        All = 0,
        FirstLetter = 1,
        None = 2
    }
}
