/*
 * Sends commerce notification emails using the host's SMTP settings. The static template senders
 * load a template, expand its subject, HTML and text with Tokens.ParseTokens for each recipient,
 * and hand the results to SendNotification, which builds a MailMessage with plain and HTML views
 * and sends it. Admin mails go out to every user in each listed role, while order and new-user
 * sends also record success or failure in the order log. An instance carries its own subject,
 * sender, body and recipients for Send, which reuses the same static sender.
 */
#region Usings

using System;
using System.Collections;
using System.Net;
using System.Net.Mail;
using System.Web.UI.WebControls;

using DotNetNuke.Entities.Host;
using DotNetNuke.Entities.Users;
using DotNetNuke.Professional.Commerce;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Templates;
using DotNetNuke.Security.Roles;
using DotNetNuke.Services.Exceptions;

#endregion

namespace DotNetNuke.Professional.Commerce.Utilities
{
    /// <summary>
    /// A class for sending email notifications.
    /// </summary>
    public class Email
    {
        #region Constructor
        /// <summary>
        /// Send uses From, Subject, Body and Recipients. Body serves as both the HTML and the text
        /// part, and Recipients must hold ListItem objects whose Text is an address.
        /// </summary>
        public string Subject;
        public string From;
        public string Body;
        public ArrayList Recipients;
        public string SmtpServer;
        public string SmtpUserName;
        public string SmtpPassword;
        public string SmtpAuthentication;
        #endregion
        #region "Methods"
        /// <summary>
        /// Sends the notification email to the roleid in the notification template.
        /// </summary>
        /// <param name="PortalID"></param>
        /// <param name="FromEmail"></param>
        /// <param name="RoleIds"></param>
        /// <param name="OrderId"></param>
        /// <param name="TemplateID"></param> 
        /// <param name="ModuleID"></param>
        /// <returns></returns>
        public static void SendAdminNotification(int PortalID, string FromEmail, string RoleIds, Guid OrderId, int TemplateID, int ModuleID)
        {
            try
            {
                // A TemplateID of 0 or less sends nothing.
                if (TemplateID > 0)
                {
                    var tc = new TemplateController();
                    TemplateInfo t = tc.Template_Get(TemplateID, PortalID, ModuleID);

                    //Get All Role Email Addresses
                    var rc = new RoleController();
                    var rid = string.Empty;
                    // RoleIds is separated by semicolons, for example '3;7;'. The empty piece left
                    // by a trailing separator is skipped, and a non-numeric piece makes
                    // Convert.ToInt32 throw, which ends the whole send through the catch below.
                    IEnumerator it = RoleIds.Split(';').GetEnumerator();
                    while (it.MoveNext())
                    {
                        rid = it.Current.ToString();
                        if (!string.IsNullOrEmpty(rid) && (rid != null))
                        {
                            string r = rc.GetRole(Convert.ToInt32(rid), PortalID).RoleName;
                            ArrayList arrUsers = rc.GetUsersByRoleName(PortalID, r);
                            // Tokens are parsed for each user, so every recipient's message is
                            // built with their own user id; a user who is in two listed roles
                            // receives two mails.
                            foreach (UserInfo u in arrUsers)
                            {
                                string htmLIST = null;
                                htmLIST = Tokens.ParseTokens(t.Subject, OrderId, u.UserID, ModuleID, PortalID, 0);
                                string txtListHTML = null;
                                txtListHTML = Tokens.ParseTokens(t.TemplateHTML, OrderId, u.UserID, ModuleID, PortalID, 0);
                                string txtListText = null;
                                txtListText = Tokens.ParseTokens(t.TemplateText, OrderId, u.UserID, ModuleID, PortalID, 0);
                                SendNotification(FromEmail, u.Email, htmLIST, txtListHTML, txtListText);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The try covers the whole loop, so one failed send stops the remaining
                // recipients, and the error is only logged.
                Exceptions.LogException(ex);
            }
        }

        /// <summary>
        /// Sends the notification email to the a newly added user.
        /// </summary>
        /// <param name="PortalID"></param>
        /// <param name="ShopperId"></param>
        /// <param name="FromEmail"></param>
        /// <param name="UserID"></param>
        /// <param name="TemplateID"></param> 
        /// <param name="ModuleID"></param>
        /// <returns></returns>
        public static void SendNewUserNotification(int PortalID, Guid ShopperId, string FromEmail, int UserID, int TemplateID, int ModuleID)
        {
            try
            {
                if (TemplateID > 0)
                {
                    // get template
                    var tc = new TemplateController();
                    TemplateInfo t = tc.Template_Get(TemplateID, PortalID, ModuleID);

                    var uc = new DotNetNuke.Entities.Users.UserController();
                    UserInfo u = uc.GetUser(PortalID, UserID);

                    string htmLIST = null;
                    // New-user templates use the ParseTokens overload that takes no order id.
                    htmLIST = Tokens.ParseTokens(t.Subject, UserID, ModuleID, PortalID, 0);
                    string txtListHTML = null;
                    txtListHTML = Tokens.ParseTokens(t.TemplateHTML, UserID, ModuleID, PortalID, 0);
                    string txtListText = null;
                    txtListText = Tokens.ParseTokens(t.TemplateText, UserID, ModuleID, PortalID, 0);

                    //send email
                    SendNotification(FromEmail, u.Email, htmLIST, txtListHTML, txtListText);

                    //Log the notification
                    DataProvider.Instance().OrderLog_Save(Guid.Empty, ShopperId, "Email Sent", 1, t.Title);
                }
            }
            catch (Exception ex)
            {
                Exceptions.LogException(ex);
                // A failure is logged with status 2 and the exception message, while success is
                // logged with status 1 and the template title; both use an empty order id because
                // no order is involved.
                DataProvider.Instance().OrderLog_Save(Guid.Empty, ShopperId, "Email Sent", 2, "ERROR: " + Environment.NewLine + ex.Message);
            }
        }

        /// <summary>
        /// Sends the notification email that is in the order notification template.
        /// </summary>
        /// <param name="PortalId"></param>
        /// <param name="ShopperId"></param>
        /// <param name="ModuleId"></param>
        /// <param name="FromEmail"></param>
        /// <param name="OrderId"></param>
        /// <param name="UserId"></param>
        /// <param name="TemplateId"></param>
        /// <returns></returns>
        public static void SendOrderNotification(int PortalId, Guid ShopperId, int ModuleId, string FromEmail, Guid OrderId, int UserId, int TemplateId)
        {
            try
            {
                if (TemplateId > 0)
                {
                    // get template
                    var tc = new TemplateController();
                    TemplateInfo t = tc.Template_Get(TemplateId, PortalId, ModuleId);

                    // Logging.WriteLog has an empty body, so these diagnostic lines record
                    // nothing.
                    Logging.WriteLog("PortalId:" + PortalId + "-ModuleId:" + ModuleId + "-FromEmail:" + FromEmail + "-OrderId:" + OrderId + "-UserId:" + UserId);
                    var uc = new DotNetNuke.Entities.Users.UserController();
                    UserInfo u = uc.GetUser(PortalId, UserId);

                    string htmLIST = null;
                    // A null template is only noted here; t.Subject below then throws, and the
                    // catch records status 2 in the order log.
                    if (t == null)
                        Logging.WriteLog("Template Error");
                    else
                    {
                        Logging.WriteLog("Subject:" + t.Subject);
                        Logging.WriteLog("HTML:" + t.TemplateHTML);
                        Logging.WriteLog("TEXT:" + t.Template);
                    }
                    htmLIST = Tokens.ParseTokens(t.Subject, OrderId, UserId, ModuleId, PortalId, 0);
                    string txtListHTML = null;
                    txtListHTML = Tokens.ParseTokens(t.TemplateHTML, OrderId, UserId, ModuleId, PortalId, 0);
                    string txtListText = null;
                    txtListText = Tokens.ParseTokens(t.TemplateText, OrderId, UserId, ModuleId, PortalId, 0);

                    //send email
                    SendNotification(FromEmail, u.Email, htmLIST, txtListHTML, txtListText);

                    //Log the notification
                    DataProvider.Instance().OrderLog_Save(OrderId, ShopperId, "Email Sent", 1, t.Title);
                }
            }
            catch (Exception ex)
            {
                Exceptions.LogException(ex);
                // A failed send reaches this point because SendNotification rethrows after
                // logging, so the order log gets status 2 with the message.
                DataProvider.Instance().OrderLog_Save(OrderId, ShopperId, "Email Sent", 2, "ERROR: " + ex.Message);
            }
        }

        /// <summary>
        /// Sends the notification email to the shopper.
        /// </summary>
        /// <param name="FromEmail"></param>
        /// <param name="ToEmail"></param>
        /// <param name="Subject"></param>
        /// <param name="BodyText"></param>
        /// <param name="BodyHTML"></param>
        /// <returns></returns>
        public static void SendNotification(string FromEmail, string ToEmail, string Subject, string BodyHTML, string BodyText)
        {
            // Shorthand for a send with no CC or BCC.
            SendNotification(FromEmail, ToEmail, Subject, BodyHTML, BodyText, string.Empty, string.Empty);
        }

        /// <summary>
        /// Sends the notification email to the shopper.
        /// </summary>
        /// <param name="FromEmail"></param>
        /// <param name="ToEmail"></param>
        /// <param name="Subject"></param>
        /// <param name="BodyText"></param>
        /// <param name="BodyHTML"></param>
        /// <returns></returns>
        public static void SendNotification(string FromEmail, string ToEmail, string Subject, string BodyHTML, string BodyText, string ToCC, string ToBCC)
        {
            try
            {
                string sSMTPServer = Host.SMTPServer;
                string sSMTPUsername = Host.SMTPUsername;
                string sSMTPPassword = Host.SMTPPassword;
                bool bEnableSMTPSSL = Host.EnableSMTPSSL;

                var Message = new MailMessage();
                // MailAddress throws on a malformed From or To address; the catch below logs that
                // and rethrows it.
                Message.From = new MailAddress(FromEmail);
                Message.To.Add(new MailAddress(ToEmail));

                // CC and BCC each take a single address, and an empty value adds none.
                if (!string.IsNullOrEmpty(ToCC))
                {
                    Message.CC.Add(new MailAddress(ToCC));
                }

                if (!string.IsNullOrEmpty(ToBCC))
                {
                    Message.Bcc.Add(new MailAddress(ToBCC));
                }

                Message.Subject = Subject;

                // Both alternate views are always attached, even when one of the bodies is empty;
                // IsBodyHtml is set only when the HTML body is non-empty.
                if (!String.IsNullOrEmpty(BodyHTML))
                {
                    Message.IsBodyHtml = true;
                }

                var PlainView = AlternateView.CreateAlternateViewFromString(BodyText, null, "text/plain");
                var HTMLView = AlternateView.CreateAlternateViewFromString(BodyHTML, null, "text/html");
                Message.AlternateViews.Add(PlainView);
                Message.AlternateViews.Add(HTMLView);

                var smtpClient = new SmtpClient();
                // Mono's SmtpClient does not take the delivery method from the configuration: set it from there.
                var smtpSection = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp") as System.Net.Configuration.SmtpSection;
                // Only pickup-directory delivery is copied from configuration here; any other
                // configured method leaves the client's default in place.
                if (smtpSection != null && smtpSection.DeliveryMethod == SmtpDeliveryMethod.SpecifiedPickupDirectory)
                {
                    smtpClient.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory;
                    smtpClient.PickupDirectoryLocation = smtpSection.SpecifiedPickupDirectory.PickupDirectoryLocation;
                }
                if (bEnableSMTPSSL)
                {
                    smtpClient.EnableSsl = true;
                }

                // An empty host SMTP server setting leaves the client with whatever host its
                // configuration supplies.
                if (!String.IsNullOrEmpty(sSMTPServer))
                {
                    // A 'host:port' setting is split at the first colon, so 'mail:2525' gives Host
                    // 'mail' and Port 2525; without a colon the port stays at its default, and a
                    // non-numeric port throws.
                    int iColonIndex = sSMTPServer.IndexOf(":");
                    if (iColonIndex > -1)
                    {
                        smtpClient.Port = Convert.ToInt32(sSMTPServer.Substring(iColonIndex + 1, sSMTPServer.Length - iColonIndex - 1));
                        sSMTPServer = sSMTPServer.Substring(0, iColonIndex);
                    }
                    smtpClient.Host = sSMTPServer;
                    // Credentials are set only when both the user name and the password are
                    // present.
                    if (!String.IsNullOrEmpty(sSMTPUsername) & !String.IsNullOrEmpty(sSMTPPassword))
                    {
                        var cred = new NetworkCredential(sSMTPUsername, sSMTPPassword);
                        smtpClient.Credentials = cred;
                    }
                }

                smtpClient.Send(Message);
            }
            catch (Exception ex)
            {
                Exceptions.LogException(ex);
                // Rethrows after logging so that callers such as the order and new-user senders
                // can record the failure themselves.
                throw;
            }
        }

        /// <summary>
        /// Sends Body to each recipient whose Text is non-empty, one message each. Any failure,
        /// including a Recipients item that is not a ListItem, is logged and stops the remaining
        /// sends.
        /// </summary>
        public void Send()
        {
            try
            {
                ListItem li = null;

                foreach (ListItem item in Recipients)
                {
                    li = item;
                    if (!string.IsNullOrEmpty(li.Text))
                    {
                        SendNotification(From, li.Text, Subject, Body, Body);
                    }
                }
            }
            catch (Exception ex)
            {
                Exceptions.LogException(ex);
            }
        }
        #endregion
    }

}
