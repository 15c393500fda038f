// Stand-in for the platform's cache loader delegate: makes the value of an entry that is not cached.
namespace DotNetNuke.Common.Utilities
{
    public delegate object CacheItemExpiredCallback(CacheItemArgs dataArgs);
}
