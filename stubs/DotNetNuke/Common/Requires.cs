// Stand-in for the platform's argument guards.
using System;

namespace DotNetNuke.Common
{
    public static partial class Requires
    {
        public static void NotNull(string argName, object argValue)
        {
            if (argValue == null)
            {
                throw new ArgumentNullException(argName);
            }
        }

        public static void NotNullOrEmpty(string argName, string argValue)
        {
            if (string.IsNullOrEmpty(argValue))
            {
                throw new ArgumentException(argName + " is null or empty.", argName);
            }
        }
    }
}
