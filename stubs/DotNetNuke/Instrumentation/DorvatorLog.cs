// Stand-in for the platform's logger facade: writes through the stand-in's trace logger.
using System;

namespace DotNetNuke.Instrumentation
{
    public static partial class DorvatorLog
    {
        public static void Error(Exception exception)
        {
            LoggerSource.Instance.GetLogger("DorvatorLog").Error(exception);
        }
    }
}
