// Stand-in for the platform's Mail service (part 010's member): the overload with the body type as text.
using System.Text;

namespace DotNetNuke.Services.Mail
{
    public partial class Mail
    {
        public static string SendMail(string mailFrom, string mailTo, string bcc, string subject, string body, string attachment, string bodyType,
                                      string smtpServer, string smtpAuthentication, string smtpUsername, string smtpPassword)
        {
            MailFormat format = bodyType != null && bodyType.ToLowerInvariant() == "html" ? MailFormat.Html : MailFormat.Text;
            return SendMail(mailFrom, mailTo, "", bcc, MailPriority.Normal, subject, format, Encoding.UTF8, body, attachment, smtpServer,
                            smtpAuthentication, smtpUsername, smtpPassword);
        }
    }
}
