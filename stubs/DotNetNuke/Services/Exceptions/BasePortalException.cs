// Stand-in for the platform's BasePortalException: an exception logged by the portal.
using System;

namespace DotNetNuke.Services.Exceptions
{
    [Serializable]
    public partial class BasePortalException : Exception
    {
        public BasePortalException()
        {
        }

        public BasePortalException(string message) : base(message)
        {
        }

        public BasePortalException(string message, Exception inner) : base(message, inner)
        {
        }
    }
}
