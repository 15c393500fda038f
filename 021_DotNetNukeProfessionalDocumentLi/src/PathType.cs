/*
 * Declares the kinds of path a value can be, with None as the default.
 */
#region Using Directives


#endregion

namespace DotNetNuke.Professional.DocumentLibrary
{
    public enum PathType
    {
        None,
        Virtual,
        Absolute,
        Physical,
        AppRelative,
    }
}
