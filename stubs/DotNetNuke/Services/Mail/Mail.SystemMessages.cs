// Stand-in for the platform's Mail service (part 012's member): the system mails to a user.
using System.Text;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Services.Mail
{
    public partial class Mail
    {
        /// <summary>Sends a system mail of the given type to the user (to the portal's address for admin notices); "" when sent.</summary>
        public static string SendMail(UserInfo user, MessageType msgType, PortalSettings settings)
        {
            string subject;
            StringBuilder body = new StringBuilder();
            string to = user.Email;
            // Subjects and bodies are fixed English text in this stub, with one text for all other
            // types; the platform builds each type's mail from localized templates.
            switch (msgType)
            {
                case MessageType.PasswordReminder:
                    subject = settings.PortalName + " password reminder";
                    body.AppendLine("Dear " + user.DisplayName + ",");
                    body.AppendLine("your user name is " + user.Username + ".");
                    if (user.Membership != null && !string.IsNullOrEmpty(user.Membership.Password))
                    {
                        body.AppendLine("Your password is " + user.Membership.Password + ".");
                    }
                    break;
                case MessageType.UserRegistrationAdmin:
                    subject = settings.PortalName + ": new user " + user.Username;
                    body.AppendLine("A new user registered: " + user.Username + " (" + user.Email + ").");
                    to = settings.Email;
                    break;
                default:
                    subject = settings.PortalName + ": your registration";
                    body.AppendLine("Dear " + user.DisplayName + ",");
                    body.AppendLine("your account " + user.Username + " has been created.");
                    break;
            }
            return SendMail(settings.Email, to, "", "", MailPriority.Normal, subject, MailFormat.Text, Encoding.UTF8, body.ToString(), "", "", "", "", "");
        }
    }
}
