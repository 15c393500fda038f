Imports System.Text.RegularExpressions
Imports TestSupport
Imports TestSupport.SiteDatabase
Imports Xunit

' The Events List module on the running site's Events List page; the Events module it lists comes with the
' part's install script ("Events <id>" instances, the first a master of the second, which is a master of the third).
Public Class EventsListTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test. The client and the ids below are
    ''' therefore fresh every time, and a login never carries over between tests.
    ''' </summary>
    Private ReadOnly site As New SiteClient()
    Private ReadOnly tabId As Integer = CInt(Scalar("SELECT TabID FROM Tabs WHERE TabName = 'Events List'"))
    ''' <summary>
    ''' The page's first module, ordered by TabModuleID, is taken as the list module. LIMIT is
    ''' MySQL/MariaDB syntax.
    ''' </summary>
    Private ReadOnly listModule As Integer = CInt(Scalar("SELECT tm.ModuleID FROM TabModules tm JOIN Tabs t ON t.TabID = tm.TabID WHERE t.TabName = 'Events List' ORDER BY tm.TabModuleID LIMIT 1"))
    ''' <summary>
    ''' The lowest id among the Events modules is taken as the master instance that the list points
    ''' at.
    ''' </summary>
    Private ReadOnly masterModule As Integer = CInt(Scalar("SELECT MIN(m.ModuleID) FROM Modules m JOIN ModuleDefinitions md ON md.ModuleDefID = m.ModuleDefID JOIN DesktopModules dm ON dm.DesktopModuleID = md.DesktopModuleID WHERE dm.ModuleName = 'Events'"))

    Private Function Setting(ByVal name As String) As String
        Return CStr(Scalar("SELECT SettingValue FROM ModuleSettings WHERE ModuleID = @p0 AND SettingName = @p1", listModule, name))
    End Function

    ''' <summary>Stores the list's settings as its settings control saves them, then opens the page.</summary>
    Private Function ListWith(ByVal selectType As String, ByVal before As Integer, ByVal after As Integer, ByVal numEvents As Integer, ByVal fields As String, ByVal header As String) As String
        ' Every run writes all nine settings, so no test depends on values left by another.
        ' EventDays is fixed at 365, tooltips are on, and the list always points at the master.
        For Each pair In {({"EventsListSelectType", selectType}), ({"EventsListBeforeDays", before.ToString()}), ({"EventsListAfterDays", after.ToString()}),
                          ({"EventsListNumEvents", numEvents.ToString()}), ({"EventsListEventDays", "365"}), ({"EventsListFields", fields}),
                          ({"EventsListShowHeader", header}), ({"eventtooltip", "True"}), ({"EventsListModuleID", masterModule.ToString()})}
            ' REPLACE INTO removes any row with the same unique key before inserting, so it
            ' overwrites an existing setting instead of adding a second row.
            Scalar("REPLACE INTO ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@p0, @p1, @p2)", listModule, pair(0), pair(1))
        Next
        Return site.Get(SiteClient.SiteUrl & "Default.aspx?tabid=" & tabId)
    End Function

    Private Shared Function Names(ByVal html As String) As String()
        ' Each match starts at a row with a title (tooltip) attribute. It lazily skips cells and
        ' captures the first one whose text is a capitalised word followed by a lowercase word,
        ' such as "Board meeting". Cells with dates or times like "10:00" do not fit the pattern.
        ' A description such as "Quarterly figures" also fits, so this relies on the Event column
        ' coming before the Description column.
        Return Regex.Matches(html, "<tr title=""[^""]*"">\s*(?:<td>[^<]*</td>)*?<td>([A-Z][a-z]+ [a-z]+)</td>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Function Options(ByVal list As String) As String()
        ' The first select whose tag contains the given name is taken. Singleline lets the option
        ' list span lines, and the option texts come back in page order.
        Dim box = Regex.Match(site.Html, "<select[^>]*" & list & "[^>]*>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Matches(box, "<option[^>]*>([^<]*)</option>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub Unconfigured_ShowsTheConfigureMessage()
        ' Removing every setting leaves the module unconfigured, including its EventsListModuleID.
        Scalar("DELETE FROM ModuleSettings WHERE ModuleID = @p0", listModule)

        Dim page = site.Get(SiteClient.SiteUrl & "Default.aspx?tabid=" & tabId)

        Assert.Contains("Open the module's settings to choose an events module", page)
        ' No "lstEvents" in the page means the grid was not rendered at all.
        Assert.DoesNotContain("lstEvents", page)
    End Sub

    <Fact>
    Public Sub Settings_UpdateSavesThem_AndShowsThemAgain()
        Scalar("DELETE FROM ModuleSettings WHERE ModuleID = @p0", listModule)
        ' The settings page (ctl=Module) needs an administrator login.
        site.Login("admin", "admin123!")
        site.Get(SiteClient.SiteUrl & "Default.aspx?tabid=" & tabId & "&ctl=Module&ModuleId=" & listModule)
        ' "3 - Event" stays assigned even after Remove All (see the field-moving test), so adding
        ' Description gives the saved "3;4".
        site.PostBack("cmdAdd", New Dictionary(Of String, String) From {{"lstAvailable", "4 - Description"}})
        site.PostBack("cmdUpdate", New Dictionary(Of String, String) From {
            {"ddlPortalEvents", masterModule.ToString()}, {"SelectionType", "DAYS"}, {"txtDaysBefore", "15"}, {"txtDaysAfter", "25"},
            {"rblShowHeader", "Yes"}, {"chkToolTip", "on"}})

        ' Assigned fields are saved as their numbers joined by ";", in ascending order.
        Assert.Equal("3;4", Setting("EventsListFields"))
        Assert.Equal("DAYS", Setting("EventsListSelectType"))
        Assert.Equal("15", Setting("EventsListBeforeDays"))
        Assert.Equal("25", Setting("EventsListAfterDays"))
        Assert.Equal("Yes", Setting("EventsListShowHeader"))
        ' The ticked checkbox is saved as "True", the exact string the grid binding compares
        ' against.
        Assert.Equal("True", Setting("eventtooltip"))
        Assert.Equal(masterModule.ToString(), Setting("EventsListModuleID"))
        ' Reopening the settings page checks that every control is filled again from the saved
        ' values.
        site.Get(SiteClient.SiteUrl & "Default.aspx?tabid=" & tabId & "&ctl=Module&ModuleId=" & listModule)
        Assert.Equal({"3 - Event", "4 - Description"}, Options("lstAssigned"))
        Assert.Matches("<option selected=""selected"" value=""" & masterModule & """", site.Html)
        Assert.Matches("value=""DAYS""[^>]*checked", site.Html)
        ' The value attribute comes before txtDaysAfter in the same tag, so the pattern never
        ' crosses a ">".
        Assert.Matches("value=""25""[^>]*txtDaysAfter", site.Html)
    End Sub

    <Fact>
    Public Sub Settings_OfADeletedEventsModule_OpenOnNone()
        ' Id 99999 is assumed to belong to no module, so the saved setting points at a missing
        ' events module.
        Scalar("REPLACE INTO ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@p0, 'EventsListModuleID', '99999')", listModule)
        site.Login("admin", "admin123!")

        site.Get(SiteClient.SiteUrl & "Default.aspx?tabid=" & tabId & "&ctl=Module&ModuleId=" & listModule)

        Assert.DoesNotContain("An error has occurred.", site.Html)
        ' The dropdown starts with "None" and, per the next assertion, nothing in the page is
        ' marked selected.
        Assert.Equal("None", Options("ddlPortalEvents")(0))
        Assert.DoesNotMatch("<option selected=""selected""", site.Html)
    End Sub

    <Fact>
    Public Sub DaysRange_ListsTheEventsOfTheModuleAndItsLinkedModules()
        ' NumEvents 2 is ignored in DAYS mode, which is why all five events in the 15-before,
        ' 25-after window are listed. Fields "1;3;4" show Date, Event and Description.
        Dim page = ListWith("DAYS", 15, 25, 2, "1;3;4", "Yes")

        ' The names come from the master and its linked modules, merged and ordered by start time.
        Assert.Equal({"Spring fair", "Board meeting", "Team lunch", "Release day", "Summer party"}, Names(page))
        Assert.Matches("<td>Date</td><td>Event</td><td>Description</td>", page)
        ' With eventtooltip "True", each row's title is its event's description.
        Assert.Contains("<tr title=""Quarterly figures"">", page)
        ' The Date column shows yyyy-MM-dd. Board meeting is the event two days from today.
        Assert.Contains("<td>" & Date.Today.AddDays(2).ToString("yyyy-MM-dd") & "</td><td>Board meeting</td><td>Quarterly figures</td>", page)
    End Sub

    <Fact>
    Public Sub NumberOfEvents_ListsAtMostThatManyFromToday_WithoutHeader()
        ' EVENTS mode with NumEvents 2 lists the first two events from today onward. BeforeDays
        ' and AfterDays have no effect here.
        Dim page = ListWith("EVENTS", 15, 25, 2, "2;3", "No")

        Assert.Equal({"Board meeting", "Team lunch"}, Names(page))
        Assert.DoesNotContain("<td>Event</td>", page)
        ' Fields "2;3" show only Time, written as HH:mm, and Event.
        Assert.Contains("<td>10:00</td><td>Board meeting</td>", page)
    End Sub

    <Fact>
    Public Sub EmptyRange_ShowsTheNoEventsLabel()
        ' A 0-day window before and after covers today only. The assertions show that no seeded
        ' event falls on today.
        Dim page = ListWith("DAYS", 0, 0, 2, "1;3", "Yes")

        Assert.Matches("NoScheduledEvents"">No events are scheduled in this range\.", page)
        Assert.DoesNotContain("lstEvents", page)
    End Sub

    <Fact>
    Public Sub MovingFields_KeepsBothListsSorted()
        ' Only the fields setting is removed, so both lists start from their defaults while the
        ' other settings stay.
        Scalar("DELETE FROM ModuleSettings WHERE ModuleID = @p0 AND SettingName = 'EventsListFields'", listModule)
        site.Login("admin", "admin123!")
        site.Get(SiteClient.SiteUrl & "Default.aspx?tabid=" & tabId & "&ctl=Module&ModuleId=" & listModule)

        site.PostBack("cmdAdd", New Dictionary(Of String, String) From {{"lstAvailable", "4 - Description"}})
        ' After each move, both lists stay sorted by field number.
        Assert.Equal({"1 - Date", "2 - Time"}, Options("lstAvailable"))
        Assert.Equal({"3 - Event", "4 - Description"}, Options("lstAssigned"))
        ' Add All posts no selection, and every field ends up assigned.
        site.PostBack("cmdAddAll", Nothing)
        Assert.Equal({"1 - Date", "2 - Time", "3 - Event", "4 - Description"}, Options("lstAssigned"))
        ' Add All emptied the available list, so removing Time leaves Time as its only entry.
        site.PostBack("cmdRemove", New Dictionary(Of String, String) From {{"lstAssigned", "2 - Time"}})
        Assert.Equal({"2 - Time"}, Options("lstAvailable"))
        site.PostBack("cmdRemoveAll", Nothing)
        ' Remove All moves every field back except "3 - Event", which stays assigned.
        Assert.Equal({"1 - Date", "2 - Time", "4 - Description"}, Options("lstAvailable"))
        Assert.Equal({"3 - Event"}, Options("lstAssigned"))
    End Sub

End Class
