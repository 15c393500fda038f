/*
 * End-to-end xUnit tests drive the running site through SiteClient, which keeps cookies and the
 * last response's status, URL and HTML. They check the drop-down menu and page access for
 * anonymous, admin and host visitors, login and logout, the log viewer, the page head and the
 * scheduler history. Each signed-in client is a fresh SiteClient that has posted the login form
 * with a seeded account. Some tests also read or write the database through SiteDatabase, and the
 * scheduler test removes the row it inserts in a finally block.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using TestSupport;
using Xunit;

namespace Platform.Tests
{
    /// <summary>The jobs of the site itself: the home page with its drop-down menu, login and logout, the page head, the scheduler's history.</summary>
    public class SiteTests
    {
        [Fact]
        public void HomePage_MenuShowsThePagesEachVisitorMaySee()
        {
            var visitor = new SiteClient();
            visitor.Get("Default.aspx");
            Assert.Equal(System.Net.HttpStatusCode.OK, visitor.StatusCode);
            // MenuPages parses the jd_menu list of the page last fetched, so it must come after a
            // Get.
            var anonymous = visitor.MenuPages();
            Assert.Contains("Home", anonymous);
            Assert.DoesNotContain("Admin", anonymous);
            Assert.DoesNotContain("Host", anonymous);

            // SignedIn returns the client holding the page the login post answered with, so
            // MenuPages reads that page's menu.
            var admin = SiteClient.SignedIn("admin", "admin123!").MenuPages();
            Assert.Contains("Admin", admin);
            Assert.DoesNotContain("Host", admin);

            var host = SiteClient.SignedIn("host", "host123!").MenuPages();
            Assert.Contains("Admin", host);
            Assert.Contains("Host", host);
        }

        [Fact]
        public void AdminPage_AnonymousIsSentToLoginAndUsersAreRefused()
        {
            // The Admin link is taken from an admin's menu because an anonymous menu has none, and
            // PageUrl throws when the link is missing.
            var url = SiteClient.SignedIn("admin", "admin123!").PageUrl("Admin");
            var visitor = new SiteClient();
            visitor.Get(url);
            // HttpClient follows the redirect, so Url holds the final address, the login page.
            Assert.Contains("ctl=Login", visitor.Url);
            var user = SiteClient.SignedIn("user1", "user123!");
            user.Get(url);
            // A signed-in user without rights gets a 403 page, not the redirect an anonymous
            // visitor gets.
            Assert.Equal(System.Net.HttpStatusCode.Forbidden, user.StatusCode);
            Assert.Contains("Access Denied", user.Html);
        }

        [Theory]
        [InlineData("admin", "admin123!", "Administrator Account")]
        [InlineData("host", "host123!", "SuperUser Account")]
        [InlineData("user1", "user123!", "User One")]
        public void Login_SeededUserIsSignedIn(string user, string password, string displayName)
        {
            var client = SiteClient.SignedIn(user, password);
            Assert.Contains("<span class=\"user\">" + displayName + "</span>", client.Html);
            Assert.Contains("ctl=Logout", client.Html);
            // Scalar turns a SQL NULL into null, so this checks that logging in set LastLoginDate.
            Assert.NotNull(SiteDatabase.Scalar("SELECT LastLoginDate FROM Users WHERE Username = @p0", user));
        }

        [Fact]
        public void Login_WrongPasswordIsRefusedWithAMessage()
        {
            var client = new SiteClient();
            // The failed login page stays in Html for the checks below.
            client.Login("admin", "not-the-password");
            Assert.Contains("Login Failed", client.Html);
            Assert.Contains("ctl=Login", client.Html);
            Assert.DoesNotContain("ctl=Logout", client.Html);
        }

        [Fact]
        public void Logout_EndsTheSession()
        {
            var client = SiteClient.SignedIn("admin", "admin123!");
            client.Logout();
            Assert.DoesNotContain("ctl=Logout", client.Html);
            Assert.DoesNotContain("Admin", client.MenuPages());
        }

        [Fact]
        public void LogViewer_ListsTheEventLogWithTheApplicationStart()
        {
            // The Health Monitor links to this page by its name and reads the last application start from the log.
            var admin = SiteClient.SignedIn("admin", "admin123!");
            // The filter is joined with '&', so this relies on the menu link already carrying a
            // query string.
            admin.Get(admin.PageUrl("Log Viewer") + "&LogTypeKey=APPLICATION_START");
            Assert.Contains("<td>APPLICATION_START</td>", admin.Html);
        }

        [Fact]
        public void HostPage_HeadLinksTheStylesheetsThatModulesAdd()
        {
            // The store adds its theme's module.css to the host page's "CSS" placeholder.
            var visitor = new SiteClient();
            visitor.Get(visitor.PageUrl("Commerce"));
            // (?s) lets '.' cross line breaks, and the lazy .*? stops at the first </head>, so
            // only links in the head count.
            var head = Regex.Match(visitor.Html, "(?s)<head>.*?</head>").Value;
            Assert.Matches("<link [^>]*href=\"/DesktopModules/DrameTra/Commerce/themes/[^\"]*module\\.css\"", head);
        }

        [Fact]
        public void Scheduler_HistoryShowsTheRunNotesAsMarkup()
        {
            // The history row borrows the lowest existing ScheduleID, and its notes hold a tag and
            // an entity.
            SiteDatabase.Execute("INSERT INTO ScheduleHistory (ScheduleID, StartDate, EndDate, Succeeded, LogNotes) SELECT MIN(ScheduleID), NOW(), NOW(), 1, 'First note <br/>Second &amp; last' FROM Schedule");
            try
            {
                var host = SiteClient.SignedIn("host", "host123!");
                host.Get(host.PageUrl("Scheduler"));
                // If the page HTML-encoded the notes, '<br/>' would show as '&lt;br/&gt;' and this
                // check would fail.
                Assert.Contains("First note <br/>Second &amp; last", host.Html);
            }
            finally
            {
                // Matching the exact note text removes the inserted row even when the assertion
                // above failed.
                SiteDatabase.Execute("DELETE FROM ScheduleHistory WHERE LogNotes = 'First note <br/>Second &amp; last'");
            }
        }
    }
}
