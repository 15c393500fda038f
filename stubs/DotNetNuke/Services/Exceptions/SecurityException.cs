// Stand-in for the platform's SecurityException: a portal exception about a security failure.
using System;

namespace DotNetNuke.Services.Exceptions
{
    [Serializable]
    public partial class SecurityException : BasePortalException
    {
    }
}
