/*
 * Calls the dashboard's Web API over HTTP as an anonymous visitor, a plain user, an admin and the
 * host, and checks which callers each action answers. Ping answers anyone, and PingAdmin turns
 * away anonymous callers and plain users. PingHost, Controls and FavoriteDashControl turn away
 * everyone below host. HelloWorld echoes the caller's user name and portal. A refused call is
 * recognised by its 401 status code, read from the client after the request, not by its body.
 */
using System;
using System.Net;
using TestSupport;
using Xunit;

namespace SimpleDashboard.Tests
{
    /// <summary>The dashboard's Web API (DashController) on the running site, routed from DashRouteMapper.</summary>
    public class DashControllerTests
    {
        /// <summary>
        /// Each test appends an action name to this base, e.g. Api + "Ping".
        /// </summary>
        private static readonly string Api = SiteClient.SiteUrl + "DesktopModules/DorvatorDash_SimpleDashboard/API/Dash/";

        [Fact]
        public void Ping_AnswersAnonymousCallers()
        {
            var anonymous = new SiteClient();
            // The expected text keeps its quotes because the action's string comes back
            // JSON-encoded.
            Assert.Equal("\"Dorvator Dash Version 01.00.00\"", anonymous.Get(Api + "Ping"));
        }

        [Fact]
        public void PingAdmin_AnswersAdministratorsOnly()
        {
            // Any signed-in admin response containing "(Admin)" passes, so only the marker is
            // checked, not the whole message.
            Assert.Contains("(Admin)", SiteClient.SignedIn("admin", "admin123!").Get(Api + "PingAdmin"));
            var anonymous = new SiteClient();
            anonymous.Get(Api + "PingAdmin");
            Assert.Equal(HttpStatusCode.Unauthorized, anonymous.StatusCode);
            var user = SiteClient.SignedIn("user1", "user123!");
            user.Get(Api + "PingAdmin");
            Assert.Equal(HttpStatusCode.Unauthorized, user.StatusCode);
        }

        [Fact]
        public void PingHost_AnswersHostOnly()
        {
            Assert.Contains("(Host)", SiteClient.SignedIn("host", "host123!").Get(Api + "PingHost"));
            var admin = SiteClient.SignedIn("admin", "admin123!");
            admin.Get(Api + "PingHost");
            Assert.Equal(HttpStatusCode.Unauthorized, admin.StatusCode);
        }

        [Fact]
        public void HelloWorld_ReturnsCallersNameAndPortal()
        {
            var body = SiteClient.SignedIn("user1", "user123!").Get(Api + "HelloWorld");
            Assert.Contains("\"Username\":\"user1\"", body);
            Assert.Contains("\"portalId\":0", body);
        }

        [Fact]
        public void Controls_ExportsTheFileIntegrityReportToHostOnly()
        {
            var client = SiteClient.SignedIn("host", "host123!");
            // The second argument asks for XML, so the report is matched by its dashControl
            // element.
            var body = client.Get(Api + "Controls", "application/xml");
            Assert.Equal(HttpStatusCode.OK, client.StatusCode);
            Assert.Contains("<dashControl name=\"File Integrity\">", body);
            Assert.Contains("FileIntegrityReport", body);

            var anonymous = new SiteClient();
            anonymous.Get(Api + "Controls", "application/xml");
            Assert.Equal(HttpStatusCode.Unauthorized, anonymous.StatusCode);
        }

        [Fact]
        public void FavoriteDashControl_IsKeptPerHostUser()
        {
            var host = SiteClient.SignedIn("host", "host123!");
            // A fresh six-character suffix, e.g. "Control3f9a1c", means the GET passes only if
            // this run's POST stored the value.
            var name = "Control" + Guid.NewGuid().ToString("N").Substring(0, 6);
            Assert.Contains("\"Result\":\"success\"", host.PostJson(Api + "FavoriteDashControl", "{\"data\":\"" + name + "\"}"));
            Assert.Contains("\"data\":\"" + name + "\"", host.Get(Api + "FavoriteDashControl"));

            var admin = SiteClient.SignedIn("admin", "admin123!");
            admin.Get(Api + "FavoriteDashControl");
            // The admin's 401 shows the favorite is served to host users only.
            Assert.Equal(HttpStatusCode.Unauthorized, admin.StatusCode);
        }
    }
}
