Imports System.Net
Imports Xunit

' Each request goes to the site's role example page, which calls ASP.NET's Roles API on DNNSQLRoleProvider.
Public Class RoleProviderTests

    Private ReadOnly role As String = "Role" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Private Shared Function Roles(ByVal query As String) As String
        ' SITE_URL is used when set, otherwise a local default. The trailing slash is trimmed so
        ' the path that follows is joined with a single slash.
        Dim site = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/").TrimEnd("/"c)
        Using client As New WebClient()
            ' The query is sent as given, without encoding; the role names built here are letters
            ' and digits only.
            Return client.DownloadString(site & "/Providers/DNNSQLRoleProvider/RolesExample.aspx?" & query)
        End Using
    End Function

    <Fact>
    Public Sub CreateRole_TwiceIsRefused_AndTheRoleIsListed()
        ' Asserts that the first create reports no error.
        Assert.DoesNotContain("error=", Roles("action=create&role=" & role))

        Dim again = Roles("action=create&role=" & role)

        Assert.Contains("error=" & role & " already exists in the database", again)
        Assert.Contains("exists=True", again)
        Assert.Matches("roles=.*\b" & role & "\b", again)
        Roles("action=delete&role=" & role)
    End Sub

    <Fact>
    Public Sub AddAndRemoveUsers_GiveTheStoredAnswers()
        Roles("action=create&role=" & role)

        ' "%25" arrives at the page as "%", so the pattern is "us%". It finds user1 but not admin.
        Dim added = Roles("action=add&role=" & role & "&users=admin,user1&pattern=us%25")
        Dim removed = Roles("action=remove&role=" & role & "&users=user1")

        ' The vbLf ends the list, so "admin,user1" cannot match a longer list that merely starts
        ' with it.
        Assert.Contains("usersInRole=admin,user1" & vbLf, added)
        Assert.Contains("found=user1" & vbLf, added)
        Assert.Matches("rolesFor admin=.*\b" & role & "\b", added)
        Assert.Contains("isInRole user1=True", added)
        Assert.Contains("usersInRole=admin" & vbLf, removed)
        Assert.Contains("isInRole user1=False", removed)
        Roles("action=delete&role=" & role)
    End Sub

    <Fact>
    Public Sub AddUsers_UnknownOrAlreadyInRole_IsRefused()
        ' The role is created and admin is added, so the second add of admin below must be
        ' refused, and removing user1, who was never added, must be refused too.
        Roles("action=create&role=" & role & "&users=admin")
        Roles("action=add&role=" & role & "&users=admin")

        Assert.Contains("error=One or more of the specified user/role names was not found.", Roles("action=add&role=" & role & "&users=nobody_" & role))
        Assert.Contains("error=One or more of the specified user names is already associated", Roles("action=add&role=" & role & "&users=admin"))
        Assert.Contains("error=One or more of the specified user names is not associated", Roles("action=remove&role=" & role & "&users=user1"))
        Roles("action=delete&role=" & role)
    End Sub

    <Fact>
    Public Sub DeleteRole_OnlyEmpty_IsRefusedWhileItHasUsers()
        Roles("action=create&role=" & role)
        Roles("action=add&role=" & role & "&users=user1")

        ' While user1 is in the role, onlyEmpty=true makes the delete fail. With onlyEmpty=false
        ' the same delete succeeds.
        Assert.Contains("error=" & role & " is not empty", Roles("action=delete&onlyEmpty=true&role=" & role))
        Dim deleted = Roles("action=delete&onlyEmpty=false&role=" & role)

        Assert.Contains("deleted=True", deleted)
        Assert.Contains("exists=False", deleted)
    End Sub

    <Fact>
    Public Sub ApplicationName_ScopesOneRequestOnly()
        ' Created under the application "other" plus the role name. The next request, without app,
        ' must report application "/" and not find the role there.
        Dim other = Roles("app=other" & role & "&action=create&role=" & role)
        Dim next_ = Roles("role=" & role)

        Assert.Contains("application=other" & role, other)
        Assert.Contains("exists=True", other)
        Assert.Contains("application=/" & vbLf, next_)
        Assert.Contains("exists=False", next_)
        ' Cleanup passes the same app so the delete reaches that application.
        Roles("app=other" & role & "&action=delete&role=" & role)
    End Sub

End Class
