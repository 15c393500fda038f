// Stand-in for the platform's mail body format.
namespace DotNetNuke.Services.Mail
{
    public enum MailFormat
    {
        Text,
        Html
    }
}
