// Stand-in for the platform's caching provider: the site runs on one server, so it is no web farm.
namespace DotNetNuke.Services.Cache
{
    public partial class CachingProvider
    {
        private static readonly CachingProvider instance = new CachingProvider();

        public static CachingProvider Instance()
        {
            return instance;
        }

        public virtual bool IsWebFarm()
        {
            return false;
        }
    }
}
