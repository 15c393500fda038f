Imports System.Net
Imports System.Text.RegularExpressions
Imports TestSupport
Imports TestSupport.SiteDatabase
Imports Xunit

' The Help module on the running site's Help page, as admin.
Public Class HelpSiteTests

    ''' <summary>
    ''' "Tutorial " plus eight hex digits, new for each test instance. Titles keeps only the entries
    ''' that start with it, so tutorials left by other runs are ignored.
    ''' </summary>
    Private ReadOnly name As String = "Tutorial " & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly site As New SiteClient()

    Private Shared Function CategoryId(ByVal category As String) As Integer
        ' If several categories share a name, the lowest id wins. CInt fails when no category has
        ' that name.
        Return CInt(Scalar("SELECT CategoryID FROM Help_Categories WHERE Name = @p0 ORDER BY CategoryID LIMIT 1", category))
    End Function

    ''' <summary>
    ''' Returned as Object so the tests can check with Assert.Null that no row exists. Callers that
    ''' expect a row wrap the result in CInt.
    ''' </summary>
    Private Shared Function TutorialId(ByVal title As String) As Object
        Return Scalar("SELECT TutorialID FROM Help_Tutorials WHERE Title = @p0", title)
    End Function

    Private Shared Function Categories(ByVal title As String) As String
        ' Names are joined in name order, for example "Administration,Getting started".
        ' GROUP_CONCAT over zero rows gives NULL, which IFNULL turns into "" when the tutorial has
        ' no categories or does not exist.
        Return CStr(Scalar("SELECT IFNULL(GROUP_CONCAT(c.Name ORDER BY c.Name), '') FROM Help_TutorialCategories tc JOIN Help_Categories c ON c.CategoryID = tc.CategoryID JOIN Help_Tutorials t ON t.TutorialID = tc.TutorialID WHERE t.Title = @p0", title))
    End Function

    ''' <summary>The address (decoded) that the pattern's first group finds in the page.</summary>
    Private Shared Function Link(ByVal html As String, ByVal pattern As String) As String
        ' When the pattern does not match, group 1 is empty and the result is "". HtmlDecode turns
        ' "&amp;" in an href back into "&" so the address can be requested.
        Return WebUtility.HtmlDecode(Regex.Match(html, pattern).Groups(1).Value)
    End Function

    Private Function HelpPage() As String
        site.Get(SiteClient.SiteUrl & "Default.aspx")
        ' Loads the home page and returns the href of the first link whose text is exactly "Help".
        Return Link(site.Html, "href=""([^""]*)""[^>]*>\s*Help\s*<")
    End Function

    ''' <summary>Opens the Add Tutorial action of the Help module and saves the form with the ticked categories.</summary>
    Private Function AddTutorial(ByVal title As String, ParamArray categoryNames() As String) As String
        site.Get(HelpPage())
        site.Get(Link(site.Html, "href=""([^""]*)""[^>]*>\s*Add Tutorial"))
        Return Save(title, categoryNames)
    End Function

    Private Function Save(ByVal title As String, ByVal categoryNames() As String) As String
        Dim values As New Dictionary(Of String, String) From {
            {"txtTitle", title}, {"teShortDescription$txtDesktopHTML", "Short of " & title},
            {"teDescription$txtDesktopHTML", "Long text of " & title}, {"txtKeyWords", "help words"}}
        ' All three categories get a form entry: "on" for those named, Nothing for the rest. The
        ' checkbox names are "DORVATORTree1$" followed by the category id.
        For Each category In {"Getting started", "Installation", "Administration"}
            values("DORVATORTree1$" & CategoryId(category)) = If(categoryNames.Contains(category), "on", Nothing)
        Next
        Return site.PostBack("cmdUpdate", values)
    End Function

    Private Function Titles(ByVal html As String) As String()
        ' Returns the text of each class="tutorial" element in page order. The name prefix also
        ' keeps derived titles such as name & " next".
        Return Regex.Matches(html, "class=""tutorial""[^>]*>([^<]*)<").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).Where(Function(t) t.StartsWith(name)).ToArray()
    End Function

    <Fact>
    Public Sub AddTutorial_InTwoCategories_IsListedAndOpened()
        site.Login("admin", "admin123!")

        Dim list = AddTutorial(name, "Getting started", "Administration")
        AddTutorial(name & " next", "Administration")
        ' The category is chosen by adding "&CID=" and the category id to the Help page address.
        list = site.Get(HelpPage() & "&CID=" & CategoryId("Administration"))

        Assert.Equal("Administration,Getting started", Categories(name))
        Assert.Contains("Running the site", list)
        Assert.Equal({name, name & " next"}, Titles(list))
        Assert.Contains("Short of " & name & "<", list)
        ' The trailing "<" makes the anchor text exactly name, so the link to name & " next" does
        ' not match.
        Dim detail = site.Get(Link(list, "href=""([^""]*)""[^>]*>" & name & "<"))
        Assert.Contains("Long text of " & name, detail)
        ' The Next link on the detail page must point to the other tutorial in the same category
        ' and carry cid. In the raw HTML the separator appears as "&amp;".
        Assert.Matches("id=""[^""]*hypNext""[^>]*href=""[^""]*TID=" & CInt(TutorialId(name & " next")) & "&amp;cid=" & CategoryId("Administration"), detail)
        Assert.Matches("id=""[^""]*hypBack""[^>]*href=""[^""]*cid=" & CategoryId("Administration"), detail)
    End Sub

    <Fact>
    Public Sub AddTutorial_WithoutCategoryOrTitle_IsRefused()
        site.Login("admin", "admin123!")

        ' With no category ticked, the form comes back with the message and nothing is saved.
        Dim noCategory = AddTutorial(name)
        AddTutorial("", "Getting started")
        ' Only the query part of the address reached after the post is checked.
        Dim afterNoTitle = New Uri(site.Url).Query

        Assert.Contains("Choose at least one category.", noCategory)
        Assert.Null(TutorialId(name))
        ' COUNT(*) is compared as a Long, and it must be 0 because no tutorial with an empty title
        ' was stored.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM Help_Tutorials WHERE Title = ''")))
        ' The title's validator fails on the server: the page goes back to the list without saving.
        Assert.DoesNotContain("ctl=Edit", afterNoTitle)
    End Sub

    <Fact>
    Public Sub MoveDownAndUp_AfterRenumbering_SwapsTheViewOrder()
        site.Login("admin", "admin123!")
        AddTutorial(name & " A", "Installation")
        AddTutorial(name & " B", "Installation")
        Dim list = site.Get(HelpPage() & "&CID=" & CategoryId("Installation"))

        ' Both start at view order 99: a move has nothing to swap until the category's list is renumbered.
        site.PostBack("cmdRefresh", Nothing)
        ' Read straight after cmdRefresh. View orders are sorted ascending, so "^0,1(,\d+)*$"
        ' requires renumbering to start at 0 and 1, for example "0,1".
        Dim renumbered = CStr(Scalar("SELECT GROUP_CONCAT(tc.ViewOrder ORDER BY tc.ViewOrder) FROM Help_TutorialCategories tc WHERE tc.CategoryID = @p0", CategoryId("Installation")))
        list = site.Get(HelpPage() & "&CID=" & CategoryId("Installation"))
        ' The Down link for A is found by its viewOrderDown id together with A's TutorialID in the
        ' href, which separates it from B's link.
        Dim down = Link(list, "id=""[^""]*viewOrderDown""[^>]*href=""([^""]*TutorialID=" & CInt(TutorialId(name & " A")) & "[^""]*)""")
        Dim moved = site.Get(down)
        Dim back = site.Get(Link(moved, "id=""[^""]*viewOrderUp""[^>]*href=""([^""]*TutorialID=" & CInt(TutorialId(name & " A")) & "[^""]*)"""))
        ' A visitor given the same link moves nothing.
        Dim visited = New SiteClient().Get(down)

        Assert.Matches("^0,1(,\d+)*$", renumbered)
        ' After moving down, B comes before A. Moving up from that page restores A, B, which is
        ' also the order the signed-out client must see.
        Assert.Equal({name & " B", name & " A"}, Titles(moved))
        Assert.Equal({name & " A", name & " B"}, Titles(back))
        Assert.Equal({name & " A", name & " B"}, Titles(visited))
    End Sub

    <Fact>
    Public Sub EditTutorial_ChangesItsCategories_AndDeleteRemovesIt()
        site.Login("admin", "admin123!")
        Dim list = AddTutorial(name, "Getting started")

        site.Get(Link(list, "href=""([^""]*)""[^>]*>" & name & "<"))
        site.Get(Link(site.Html, "id=""[^""]*DetailEditLink""[^>]*href=""([^""]*)"""))
        ' Checks that the edit form ticks the category saved earlier before it is changed.
        Assert.Matches("name=""[^""]*DORVATORTree1\$" & CategoryId("Getting started") & """ checked", site.Html)
        ' Only Administration is ticked, so the saved categories replace the old ones instead of
        ' being added to them; edited must read just "Administration".
        Save(name & " edited", {"Administration"})
        Dim edited = Categories(name & " edited")
        ' The edit link is found in the Administration list through ctl=Edit and the edited
        ' tutorial's TID.
        site.Get(Link(site.Get(HelpPage() & "&CID=" & CategoryId("Administration")), "href=""([^""]*ctl=Edit[^""]*TID=" & CInt(TutorialId(name & " edited")) & "[^""]*)"""))
        site.PostBack("cmdDelete", Nothing)

        Assert.Equal("Administration", edited)
        Assert.Null(TutorialId(name & " edited"))
    End Sub

    <Fact>
    Public Sub Settings_SaveTheChosenCategoryModuleOnBothModules()
        Dim helpModule = CInt(Scalar("SELECT tm.ModuleID FROM TabModules tm JOIN Tabs t ON t.TabID = tm.TabID WHERE t.TabName = 'Help' ORDER BY tm.TabModuleID LIMIT 1"))
        Dim tabId = CInt(Scalar("SELECT TabID FROM Tabs WHERE TabName = 'Help'"))
        ' A second module on the page to hold the categories.
        Dim other = CInt(Scalar("INSERT INTO Modules (PortalID, ModuleDefID) SELECT PortalID, ModuleDefID FROM Modules WHERE ModuleID = @p0; SELECT LAST_INSERT_ID();", helpModule))
        Scalar("INSERT INTO TabModules (TabID, ModuleID, ModuleTitle, PaneName, ModuleOrder) VALUES (@p0, @p1, 'Help categories', 'ContentPane', 2)", tabId, other)
        Try
            site.Login("admin", "admin123!")
            site.Get(SiteClient.SiteUrl & "Default.aspx?tabid=" & tabId & "&ctl=Module&ModuleId=" & helpModule)
            ' The settings page must offer the new module under its title "Help categories".
            Assert.Contains(">Help categories</option>", site.Html)
            site.PostBack("cmdUpdate", New Dictionary(Of String, String) From {{"cboModuleID", other.ToString()}})

            Assert.Equal(other.ToString(), Scalar("SELECT SettingValue FROM ModuleSettings WHERE ModuleID = @p0 AND SettingName = 'CategoryModuleID'", helpModule))
            Assert.Equal(other.ToString(), Scalar("SELECT SettingValue FROM ModuleSettings WHERE ModuleID = @p0 AND SettingName = 'CategoryModuleID'", other))
        Finally
            ' @p0 fills both the value and the ModuleID, so the Help module's CategoryModuleID is
            ' set back to its own id.
            Scalar("UPDATE ModuleSettings SET SettingValue = @p0 WHERE ModuleID = @p0 AND SettingName = 'CategoryModuleID'", helpModule)
            ' Removes every row that refers to the added module, ending with the module itself.
            Scalar("DELETE FROM TabModules WHERE ModuleID = @p0; DELETE FROM ModuleSettings WHERE ModuleID = @p0; DELETE FROM Help_Categories WHERE ModuleID = @p0; DELETE FROM Modules WHERE ModuleID = @p0", other)
        End Try
    End Sub

End Class
