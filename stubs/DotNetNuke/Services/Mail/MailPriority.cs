// Stand-in for the platform's mail priority.
namespace DotNetNuke.Services.Mail
{
    public enum MailPriority
    {
        Normal,
        Low,
        High
    }
}
