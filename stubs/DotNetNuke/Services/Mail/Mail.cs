// Stand-in for the platform's Mail service: sends through System.Net.Mail (the web.config pickup folder when no server is given).
using System;
using System.Net;
using System.Net.Mail;
using System.Text;

namespace DotNetNuke.Services.Mail
{
    public partial class Mail
    {
        public static string SendMail(string mailFrom, string mailTo, string cc, string bcc, MailPriority priority, string subject, MailFormat bodyFormat,
                                      Encoding bodyEncoding, string body, string attachment, string smtpServer, string smtpAuthentication,
                                      string smtpUsername, string smtpPassword)
        {
            try
            {
                using (var message = new MailMessage())
                {
                    message.From = new MailAddress(mailFrom);
                    foreach (var address in (mailTo ?? "").Split(new[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries)) message.To.Add(address.Trim());
                    foreach (var address in (cc ?? "").Split(new[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries)) message.CC.Add(address.Trim());
                    foreach (var address in (bcc ?? "").Split(new[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries)) message.Bcc.Add(address.Trim());
                    message.Subject = subject;
                    message.Body = body;
                    message.IsBodyHtml = bodyFormat == MailFormat.Html;
                    message.BodyEncoding = bodyEncoding ?? Encoding.UTF8;
                    message.Priority = priority == MailPriority.High ? System.Net.Mail.MailPriority.High : priority == MailPriority.Low ? System.Net.Mail.MailPriority.Low : System.Net.Mail.MailPriority.Normal;
                    if (!string.IsNullOrEmpty(attachment)) message.Attachments.Add(new Attachment(attachment));
                    using (var client = new SmtpClient())
                    {
                        if (!string.IsNullOrEmpty(smtpServer))
                        {
                            var parts = smtpServer.Split(':');
                            client.DeliveryMethod = SmtpDeliveryMethod.Network;
                            client.Host = parts[0];
                            if (parts.Length > 1) client.Port = int.Parse(parts[1]);
                            // Only "1" (basic) is handled in this stub; the platform also accepts
                            // "2", NTLM, which uses the default network credentials.
                            if (smtpAuthentication == "1") client.Credentials = new NetworkCredential(smtpUsername, smtpPassword);
                        }
                        else
                        {
                            // Mono's SmtpClient does not read the site's mail settings: take the pickup folder from web.config.
                            var smtp = System.Web.Configuration.WebConfigurationManager.GetSection("system.net/mailSettings/smtp") as System.Net.Configuration.SmtpSection;
                            if (smtp != null && smtp.DeliveryMethod == SmtpDeliveryMethod.SpecifiedPickupDirectory)
                            {
                                client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory;
                                client.PickupDirectoryLocation = smtp.SpecifiedPickupDirectory.PickupDirectoryLocation;
                            }
                        }
                        client.Send(message);
                    }
                }
                return "";
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }
    }
}
