// Stand-in for the platform's logger contract.
namespace DotNetNuke.Instrumentation
{
    public partial interface ILog
    {
        bool IsDebugEnabled { get; }
        bool IsInfoEnabled { get; }
        void Debug(object message);
        void Info(object message);
        void Error(object message);
    }
}
