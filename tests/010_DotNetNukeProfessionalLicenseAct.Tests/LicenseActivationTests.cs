/*
 * Exercises the host-only licence activation page through SiteClient postbacks, and calls the
 * License class directly for key parsing. OpenLicencePage signs in as host and stops the test
 * unless the add button is there; Fields turns alternating name/value arguments into a form
 * dictionary. Most flows post one command to reveal a panel, post that panel's button with field
 * values, then reload the page to check what was stored. The deactivation test waits out an
 * application restart caused by a web.config change, and the trial-extension tests read the mail
 * folder and web.config under the build folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using TestSupport;
using DotNetNuke.Professional.LicenseActivation.Licensing;
using Xunit;

namespace LicenseActivation.Tests
{
    /// <summary>The Licence Activation page (host only) on the running site, and the licence key check it rests on.</summary>
    public class LicenseActivationTests
    {
        private static SiteClient OpenLicencePage()
        {
            var host = SiteClient.SignedIn("host", "host123!");
            host.Get(host.PageUrl("Licence Activation"));
            // The add button's presence shows the host got the licence page itself rather than an
            // access-denied page.
            Assert.Contains("cmdAddLicense", host.Html);
            return host;
        }

        private static Dictionary<string, string> Fields(params string[] pairs)
        {
            var fields = new Dictionary<string, string>();
            // Even indexes are names, odd ones values; Fields("a", "1", "b", "2") gives {a: 1, b:
            // 2}, no arguments give an empty form, a repeated name keeps the later value, and an
            // odd count throws IndexOutOfRangeException on the last name.
            for (int i = 0; i < pairs.Length; i += 2) fields[pairs[i]] = pairs[i + 1];
            return fields;
        }

        [Fact]
        public void LicenceList_ShowsTheLicencesAndTheAddButton()
        {
            var host = OpenLicencePage();
            // The Server column header, allowing any whitespace around the text.
            Assert.Matches("<th>\\s*Server\\s*</th>", host.Html);
            // The add button is a link whose href runs javascript, so it is pressed by posting
            // back its id.
            Assert.Matches("<a[^>]*id=\"[^\"]*cmdAddLicense\"[^>]*href=\"javascript", host.Html);
        }

        [Fact]
        public void LicencePage_SendsOtherUsersToAccessDenied()
        {
            var user = SiteClient.SignedIn("user1", "user123!");
            // The URL is taken from a host session; the user then requests it directly and must
            // not get the licence page content.
            string url = SiteClient.SignedIn("host", "host123!").PageUrl("Licence Activation");
            user.Get(url);
            Assert.DoesNotContain("cmdAddLicense", user.Html);
        }

        [Fact]
        public void AddLicenceOnline_IsRefusedByTheLicenceServer()
        {
            var host = OpenLicencePage();
            string page = host.Url;
            // Posting cmdAddLicense with no fields opens the add-licence panel whose buttons the
            // next postback presses.
            host.PostBack("cmdAddLicense", Fields());
            host.PostBack("cmdAutoActivation", Fields("txtAccount", "buyer@example.com", "txtInvoice", "INV-77", "lstLicenseType", "Production"));
            Assert.Contains("Invoice INV-77 was not found", host.Html);
            host.Get(page);
            // After reloading, the refused invoice must not appear, so a refused online activation
            // stores nothing.
            Assert.DoesNotContain("INV-77", host.Html);
        }

        [Fact]
        public void AddLicenceOnline_EmptyAccountIsRefusedByTheValidator()
        {
            var host = OpenLicencePage();
            host.PostBack("cmdAddLicense", Fields());
            host.PostBack("cmdAutoActivation", Fields("txtAccount", "", "txtInvoice", "INV-1"));
            // The validator's message span, matched by the valAccount id inside the span tag.
            Assert.Matches("<span[^>]*valAccount[^>]*>Enter the account e-mail.</span>", host.Html);
        }

        [Fact]
        public void ManualActivation_StoresAPendingLicenceAndRefusesAnyKey()
        {
            var host = OpenLicencePage();
            string page = host.Url;
            host.PostBack("cmdAddLicense", Fields());
            host.PostBack("cmdGenLicenseKey", Fields("txtAccount", "buyer@example.com", "txtInvoice", "INV-5", "lstLicenseType", "Production"));
            // The server id is read from the txtServerId textarea and trimmed of the whitespace
            // around it.
            string serverId = Regex.Match(host.Html, "<textarea[^>]*txtServerId[^>]*>\\s*([^<]+)</textarea>").Groups[1].Value.Trim();
            Assert.NotEqual("", serverId);
            // The server id must not carry the account e-mail in plain text.
            Assert.DoesNotContain("buyer@example.com", serverId);

            // The key has the data.signature form, Base64 data, a dot and a short Base64 tail,
            // which the page answers with its generic error.
            host.PostBack("cmdUpload", Fields("txtActivationKey", Convert.ToBase64String(Encoding.UTF8.GetBytes("vm,Production,2099-01-01,2099-01-01")) + ".AAAA"));
            Assert.Contains("An unknown error occurred.", host.Html);

            host.Get(page);
            // The pending licence stays listed after the failed upload.
            Assert.Contains("INV-5", host.Html);
            // The licence server refuses renewal, so the stored licence offers no Renew button.
            Assert.DoesNotContain("cmdRenew", host.Html);
        }

        [Fact]
        public void ManualActivation_CancelDeletesThePendingLicence()
        {
            var host = OpenLicencePage();
            string page = host.Url;
            host.PostBack("cmdAddLicense", Fields());
            host.PostBack("cmdGenLicenseKey", Fields("txtAccount", "buyer@example.com", "txtInvoice", "INV-6", "lstLicenseType", "Production"));
            // A second host session confirms the pending licence is listed before cancel is
            // pressed.
            Assert.Contains("INV-6", SiteClient.SignedIn("host", "host123!").Get(page));

            host.PostBack("cmdCancel", Fields());
            host.Get(page);
            Assert.DoesNotContain("INV-6", host.Html);
        }

        [Fact]
        public void DeactivateDevelopmentLicence_DeletesItWithoutTheServer()
        {
            var host = OpenLicencePage();
            string page = host.Url;
            host.PostBack("cmdAddLicense", Fields());
            host.PostBack("cmdGenLicenseKey", Fields("txtAccount", "dev@example.com", "txtInvoice", "INV-DEV", "lstLicenseType", "Development"));
            host.Get(page);
            Assert.Contains("INV-DEV", host.Html);
            Assert.Contains("Development", host.Html);

            // The button is sent as a form field with no event target, as a plain submit button
            // would be; a null reply becomes empty so the Contains check below works.
            var reply = host.PostBackRestarting(null, Fields("cmdDeactivate", "Deactivate")) ?? "";
            // Deactivating touches web.config: let the application restart before the next request. The success
            // message is kept in the user's personalization across the restart and shown once on the redirected page.
            System.Threading.Thread.Sleep(5000);
            // If the reply did not carry the message, it is fetched after the restart from the
            // page with ShowMsg=true.
            if (!reply.Contains("The licence has been deactivated.")) reply = host.GetAfterRestart(page + "&ShowMsg=true");
            Assert.Contains("The licence has been deactivated.", reply);
            host.GetAfterRestart(page);
            Assert.DoesNotContain("INV-DEV", host.Html);
        }

        [Fact]
        public void RequestTrialExtension_SendsTheMailWithTheHostId()
        {
            string mail = Path.Combine(SiteClient.BuildFolder(), "mail");
            // A missing mail folder counts as zero files.
            var before = Directory.Exists(mail) ? Directory.GetFiles(mail).Length : 0;
            var host = OpenLicencePage();
            host.PostBack("cmdExtendTrial", Fields());
            host.PostBack("cmdRequestExtension", Fields("txtEmail", "trial@example.com", "txtFirstName", "Ann", "txtLastName", "Lee", "txtCompany", "Lee Ltd"));
            Assert.Contains("Your request for a trial extension has been sent.", host.Html);
            Assert.True(Directory.GetFiles(mail).Length > before);
            // Only the mails whose headers name the trial extension subject are kept.
            var sent = Directory.GetFiles(mail).Select(File.ReadAllText).Where(m => m.Contains("Subject: Trial extension request")).ToList();
            Assert.Contains(sent, m => m.Contains("To: licensing@example.com"));
            // The body (Base64) names the requester and the host's id.
            var bodies = sent.Select(m => Encoding.UTF8.GetString(Convert.FromBase64String(m.Substring(m.IndexOf("\r\n\r\n", StringComparison.Ordinal)).Trim())));
            // The host id must be 36 characters of lowercase hex and dashes, the GUID text form.
            Assert.Contains(bodies, b => b.Contains("Ann Lee") && Regex.IsMatch(b, "Host: [0-9a-f-]{36}"));
        }

        [Fact]
        public void ActivateTrialExtension_RefusesAKeyNotMadeForThisHost()
        {
            string config = Path.Combine(SiteClient.BuildFolder(), "site", "web.config");
            // A snapshot of web.config, compared at the end to show that neither refused key
            // changed the configuration.
            string before = File.ReadAllText(config);
            var host = OpenLicencePage();
            host.PostBack("cmdActivateTrial", Fields());
            // A plain key, and Base64 junk that decrypts to nothing: both are refused with the message alone.
            foreach (string key in new[] { "DPE,not-this-host,2099-01-01", "QUJD" })
            {
                host.PostBack("cmdActivateExtension", Fields("txtLicenseKey", key));
                Assert.Contains("The trial extension key is not valid for this installation.", host.Html);
                // No "Error:" text, so a refused key gives the plain message rather than an error
                // report.
                Assert.DoesNotContain("Error:", host.Html);
            }
            Assert.Equal(before, File.ReadAllText(config));
        }

        [Fact]
        public void ParseKey_ServerErrorReplyLeavesTheLicenceInvalid()
        {
            var licence = new License(new LicenseInfo { HostName = "vm" });
            // A server error reply, kept word for word as the status, leaves the licence invalid
            // and not activated.
            licence.ParseKey("[ERROR][ACT4][all in use]");
            Assert.False(licence.IsValid);
            Assert.False(licence.Activated);
            Assert.Equal("[ERROR][ACT4][all in use]", licence.Status);
        }

        [Fact]
        public void ParseKey_RefusesAKeyNotSignedByTheLicenceServer()
        {
            var licence = new License(new LicenseInfo { HostName = "vm" });
            byte[] data = Encoding.UTF8.GetBytes("vm,Production,2099-01-01,2099-01-01");
            using (var rsa = new RSACryptoServiceProvider(1024))
            {
                // The signature is genuine RSA/SHA-1 over the data, but from a freshly made
                // 1024-bit key pair rather than the licence server's key, so only the signer check
                // can refuse it.
                byte[] signature = rsa.SignData(data, new SHA1CryptoServiceProvider());
                licence.ParseKey(Convert.ToBase64String(data) + "." + Convert.ToBase64String(signature));
            }
            Assert.False(licence.IsValid);
            Assert.Equal("Key is not signed by the licence server", licence.Status);
        }
    }
}
