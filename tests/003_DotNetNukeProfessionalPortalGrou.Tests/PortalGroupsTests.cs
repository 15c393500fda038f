/*
 * Drives the host Portal Groups pages like a browser. Each test signs in as host, posts back
 * buttons and fields on the list or edit page, and reads group membership and user-to-portal rows
 * straight from the database. The constructor resets the data before every test, because xUnit
 * builds a new instance per test. After the reset there are no groups, no portal is in a group,
 * and users 102 and 103 belong only to portals 1 and 2. CreateGroup returns a client left on a new
 * group's edit page, from which the membership tests post back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using TestSupport;
using Xunit;

namespace PortalGroups.Tests
{
    /// <summary>The Portal Groups host page: list, create, edit members (moving and copying users), update and delete groups.</summary>
    public class PortalGroupsTests
    {
        /// <summary>
        /// Relative URLs of the list page and its module's edit control, both found from the
        /// database in the constructor.
        /// </summary>
        private readonly string _listUrl;
        private readonly string _editUrl;

        public PortalGroupsTests()
        {
            // Each job starts with no groups and the seeded portals 1 and 2 with their own users.
            SiteDatabase.Execute("UPDATE Portals SET PortalGroupID = -1");
            SiteDatabase.Execute("DELETE FROM PortalGroups");
            // Clearing both portals' and both users' UserPortals rows before inserting means user
            // 102 starts only in portal 1 and user 103 only in portal 2, whatever an earlier test
            // moved or copied.
            SiteDatabase.Execute("DELETE FROM UserPortals WHERE PortalId IN (1, 2) OR UserId IN (102, 103)");
            SiteDatabase.Execute("INSERT INTO UserPortals (UserId, PortalId, Authorised) VALUES (102, 1, 1), (103, 2, 1)");
            var tabId = SiteDatabase.Scalar("SELECT TabID FROM Tabs WHERE TabName = 'Portal Groups'");
            var moduleId = SiteDatabase.Scalar("SELECT ModuleID FROM TabModules WHERE TabID = @p0", tabId);
            _listUrl = "Default.aspx?tabid=" + tabId;
            // ctl=Edit with mid opens the module's edit control; tests append PortalGroupID to it
            // to open an existing group.
            _editUrl = _listUrl + "&ctl=Edit&mid=" + moduleId;
        }

        /// <summary>
        /// A value of -1 means the portal is in no group.
        /// </summary>
        private static int GroupOf(int portalId)
        {
            return Convert.ToInt32(SiteDatabase.Scalar("SELECT PortalGroupID FROM Portals WHERE PortalID = @p0", portalId));
        }

        /// <summary>
        /// Sorted by portal, so tests can compare with ordered lists such as [0, 1].
        /// </summary>
        private static List<int> PortalsOf(int userId)
        {
            return SiteDatabase.Rows("SELECT PortalId FROM UserPortals WHERE UserId = @p0 ORDER BY PortalId", userId).Select(r => Convert.ToInt32(r["PortalId"])).ToList();
        }

        /// <summary>Creates a group of master portal 0 and gives it the domain "localhost" (that the other portals' aliases hold).</summary>
        private SiteClient CreateGroup(string name)
        {
            var host = SiteClient.SignedIn("host", "host123!");
            host.Get(_editUrl);
            // availablePortalsList 0 picks portal 0, which becomes the group's master.
            host.PostBack("createButton", new Dictionary<string, string> { { "nameTextBox", name }, { "descriptionTextBox", "About " + name }, { "availablePortalsList", "0" } });
            // A successful create lands on a URL carrying the new PortalGroupID.
            Assert.Contains("PortalGroupID=", host.Url);
            host.PostBack("updateButton", new Dictionary<string, string> { { "domainTextBox", "localhost" } });
            // The edit page is reopened by the group's ID, looked up by name, so the returned
            // client sits on that group's page.
            host.Get(_editUrl + "&PortalGroupID=" + SiteDatabase.Scalar("SELECT PortalGroupID FROM PortalGroups WHERE PortalGroupName = @p0", name));
            return host;
        }

        [Fact]
        public void GroupList_ShowsNoGroups_AndCreateWhileTwoPortalsAreInNoGroup()
        {
            // Straight after the constructor's reset every portal is free, so the list is empty
            // and Create is offered.
            var host = SiteClient.SignedIn("host", "host123!");
            host.Get(_listUrl);
            Assert.Equal(HttpStatusCode.OK, host.StatusCode);
            Assert.Contains("There are no portal groups.", host.Html);
            Assert.DoesNotContain("rgMasterTable", host.Html);
            Assert.Contains("Create New Group", host.Html);

            // With only one portal in no group there is nothing to make a group of.
            SiteDatabase.Execute("UPDATE Portals SET PortalGroupID = 99 WHERE PortalID IN (1, 2)");
            host.Get(_listUrl);
            Assert.DoesNotContain("Create New Group", host.Html);
            Assert.Contains("A group needs at least two portals", host.Html);
        }

        [Fact]
        public void CreateGroup_WithoutNameIsRefused_WithNameIsListedWithItsEditLink()
        {
            var host = SiteClient.SignedIn("host", "host123!");
            host.Get(_editUrl);
            // An empty name must leave PortalGroups empty.
            host.PostBack("createButton", new Dictionary<string, string> { { "nameTextBox", "" }, { "availablePortalsList", "1" } });
            Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM PortalGroups")));

            host.Get(_editUrl);
            // The portal picked at create time becomes MasterPortalID and joins the group, and the
            // page moves on to the group's edit URL.
            host.PostBack("createButton", new Dictionary<string, string> { { "nameTextBox", "Sales" }, { "descriptionTextBox", "Sales sites" }, { "availablePortalsList", "1" } });
            var group = SiteDatabase.Rows("SELECT * FROM PortalGroups").Single();
            Assert.Equal("Sales", group["PortalGroupName"]);
            Assert.Equal(1, Convert.ToInt32(group["MasterPortalID"]));
            Assert.Equal(Convert.ToInt32(group["PortalGroupID"]), GroupOf(1));
            Assert.Contains("PortalGroupID=" + group["PortalGroupID"], host.Url);

            host.Get(_listUrl);
            Assert.Contains("<td>Sales</td><td>Sales sites</td>", host.Html);
            // The ampersand shows as &amp; because it is HTML-encoded inside the link's href.
            Assert.Contains("ctl=Edit&amp;mid=", host.Html);
            Assert.Contains("PortalGroupID=" + group["PortalGroupID"] + "\">Edit</a>", host.Html);
        }

        [Fact]
        public void EditGroup_AddOnePortal_AddAll_RemoveOneCopyingUsers()
        {
            var host = CreateGroup("Members");
            var groupId = GroupOf(0);

            // Add one: portal 1 joins and its user moves to the master portal.
            host.PostBack("portalsDualListBox$AddButton", new Dictionary<string, string> { { "portalsDualListBox$Available", "1" } });
            Assert.Equal(groupId, GroupOf(1));
            Assert.Equal(-1, GroupOf(2));
            // User 102 now belongs only to master portal 0, so the user was moved rather than
            // copied.
            Assert.Equal(new List<int> { 0 }, PortalsOf(102));
            // The search starts after the Selected list's markup, so the option must be found in
            // the selected box, not the available one.
            Assert.Contains("<option value=\"1\">Second Website</option>", host.Html.Substring(host.Html.IndexOf("$Selected\"", StringComparison.Ordinal)));

            // Remove it with "copy users": the group's users are copied to it.
            host.PostBack("portalsDualListBox$RemoveButton", new Dictionary<string, string> { { "portalsDualListBox$Selected", "1" }, { "copyUsers", "on" } });
            Assert.Equal(-1, GroupOf(1));
            Assert.Equal(new List<int> { 0, 1 }, PortalsOf(102));
            // After the copy, user 2 as well as user 102 belong to portals 0 and 1.
            Assert.Equal(new List<int> { 0, 1 }, PortalsOf(2));

            // Add all: both free portals join in one postback.
            host.PostBack("portalsDualListBox$AddAllButton", null);
            Assert.Equal(groupId, GroupOf(1));
            Assert.Equal(groupId, GroupOf(2));
            // User 103 moves from portal 2 to the master, as user 102 did.
            Assert.Equal(new List<int> { 0 }, PortalsOf(103));
        }

        [Fact]
        public void UpdateGroupName_ThenDeleteTheGroupWithoutMembers()
        {
            var host = CreateGroup("Old Name");
            var groupId = GroupOf(0);
            // The freshly created group's edit page offers a Delete link.
            Assert.Contains("Delete</a>", host.Html);
            host.PostBack("updateButton", new Dictionary<string, string> { { "nameTextBox", "New Name" } });
            Assert.Equal("New Name", SiteDatabase.Scalar("SELECT PortalGroupName FROM PortalGroups WHERE PortalGroupID = @p0", groupId));
            // A successful update returns to the list page.
            Assert.EndsWith(_listUrl, host.Url);

            host.Get(_editUrl + "&PortalGroupID=" + groupId);
            // Deleting removes the group, puts the master portal back in no group (-1) and leaves
            // the list empty.
            host.PostBack("deleteButton", null);
            Assert.Equal(0L, Convert.ToInt64(SiteDatabase.Scalar("SELECT COUNT(*) FROM PortalGroups")));
            Assert.Equal(-1, GroupOf(0));
            Assert.Contains("There are no portal groups.", host.Html);
        }
    }
}
