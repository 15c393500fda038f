// Stand-in for the platform's page versioning error.
using System;

namespace DotNetNuke.Entities.Tabs.TabVersions.Exceptions
{
    public partial class DorvatorTabVersionException : Exception
    {
        public DorvatorTabVersionException(string message) : base(message)
        {
        }
    }
}
