// Stand-in for the platform's logger source: loggers that write to System.Diagnostics.Trace (debug and info only when
// appSetting LogLevel is Debug or Info).
using System;
using System.Configuration;
using System.Diagnostics;

namespace DotNetNuke.Instrumentation
{
    public partial class LoggerSource
    {
        private static readonly LoggerSource instance = new LoggerSource();

        public static LoggerSource Instance
        {
            get { return instance; }
        }

        /// <summary>
        /// Each call here gives a new logger that writes to Trace. The platform's logger source
        /// instead gives loggers backed by log4net and its configuration file.
        /// </summary>
        public ILog GetLogger(Type type)
        {
            return new TraceLogger(type.FullName);
        }

        public ILog GetLogger(string name)
        {
            return new TraceLogger(name);
        }

        private sealed class TraceLogger : ILog
        {
            private readonly string _name;
            private readonly string _level = ConfigurationManager.AppSettings["LogLevel"] ?? "Error";

            public TraceLogger(string name)
            {
                _name = name;
            }

            public bool IsDebugEnabled
            {
                get { return string.Equals(_level, "Debug", StringComparison.OrdinalIgnoreCase); }
            }

            public bool IsInfoEnabled
            {
                get { return IsDebugEnabled || string.Equals(_level, "Info", StringComparison.OrdinalIgnoreCase); }
            }

            public void Debug(object message)
            {
                if (IsDebugEnabled) Trace.WriteLine(message, _name);
            }

            public void Info(object message)
            {
                if (IsInfoEnabled) Trace.TraceInformation("{0}: {1}", _name, message);
            }

            public void Error(object message)
            {
                Trace.TraceError("{0}: {1}", _name, message);
            }
        }
    }
}
