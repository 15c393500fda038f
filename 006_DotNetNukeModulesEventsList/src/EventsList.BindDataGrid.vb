Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports DotNetNuke.Services.Localization
Imports MasterEvents = DotNetNuke.Modules.Events

Partial Public MustInherit Class EventsList

    ''' <summary>
    ''' Lists the events of the chosen events module, and of the modules linked to it through its
    ''' master, in the range the settings choose: from EventsListBeforeDays before today to
    ''' EventsListAfterDays after it, or else the first EventsListNumEvents events of the next
    ''' EventsListEventDays days. Only the columns of the chosen fields show.
    ''' </summary>
    Private Sub BindDataGrid()
        ' Any value other than "DAYS" chooses count mode. A missing setting also chooses it,
        ' because the cast gives Nothing, which does not equal "DAYS".
        Dim byDays As Boolean = CType(Settings("EventsListSelectType"), String) = "DAYS"
        If byDays Then
            ' Val gives 0 for a missing or non-numeric setting. For example, BeforeDays 15 and
            ' AfterDays 25 give a window from day D−15 to D+25, while two missing settings give
            ' today only.
            DisplayStartDate = Today.AddDays(-Val(Settings("EventsListBeforeDays")))
            DisplayEndDate = Today.AddDays(Val(Settings("EventsListAfterDays")))
        Else
            DisplayStartDate = Today
            ' Count mode only looks forward, from today to EventDays ahead. It ignores BeforeDays
            ' and AfterDays.
            DisplayEndDate = Today.AddDays(Val(Settings("EventsListEventDays")))
        End If

        EventEvents = objEventInfoHelper.LoadEventDateRange(EventModuleIDRef, DisplayStartDate, DisplayEndDate, False)
        ' Events of the linked modules are loaded only when SubEvents has entries. The copy into a
        ' new ArrayList keeps the AddRange below from growing SubEvents itself.
        If SubEvents.Count > 0 Then
            Dim linkedModules As New ArrayList(SubEvents)
            linkedModules.AddRange(MasterSubEvents(EventModuleIDRef, DisplayStartDate, DisplayEndDate))
            ' Every entry, including those added from MasterSubEvents, must be an EventMasterInfo,
            ' or the loop's cast fails.
            For Each linkedModule As MasterEvents.EventMasterInfo In linkedModules
                EventEvents.AddRange(objEventInfoHelper.LoadEventDateRange(linkedModule.SubEventID, DisplayStartDate, DisplayEndDate, False))
            Next
        End If

        Dim rows As New List(Of EventObject)
        For Each objEvent As MasterEvents.EventInfo In EventEvents
            Dim row As New EventObject
            row.EventID = objEvent.EventID
            row.ModuleID = objEvent.ModuleID
            row.EventDateBegin = objEvent.EventDateBegin
            row.EventDateEnd = objEvent.EventDateEnd
            row.EventTimeBegin = objEvent.EventTimeBegin
            row.EventName = objEvent.EventName
            row.EventDesc = objEvent.EventDesc
            rows.Add(row)
        Next
        ' Rows are ordered by EventTimeBegin only. List.Sort is not stable, so events with equal
        ' start values may come out in any order.
        rows.Sort(Function(a, b) a.EventTimeBegin.CompareTo(b.EventTimeBegin))
        Dim numEvents As Integer = CInt(Val(Settings("EventsListNumEvents")))
        ' Only count mode trims the list. For example, 5 rows with NumEvents 2 leave rows 0 and 1,
        ' and a missing NumEvents (Val gives 0) removes every row.
        If Not byDays AndAlso rows.Count > numEvents Then
            rows.RemoveRange(numEvents, rows.Count - numEvents)
        End If

        ' Field numbers are 1-based, so "1;3;4" shows columns 0, 2 and 3 and hides column 1.
        Dim fields() As String = CType(Settings("EventsListFields"), String).Split(";"c)
        For i As Integer = 0 To lstEvents.Columns.Count - 1
            lstEvents.Columns(i).Visible = Array.IndexOf(fields, (i + 1).ToString) >= 0
        Next
        lstEvents.DataSource = rows
        lstEvents.DataBind()
        If CType(Settings("eventtooltip"), String) = "True" Then
            For Each item As DataGridItem In lstEvents.Items
                ' ItemIndex lines up with rows because the grid was bound to rows in this same
                ' order.
                item.ToolTip = rows(item.ItemIndex).EventDesc
            Next
        End If

        ' Exactly one of the grid and the no-events label is visible.
        lstEvents.Visible = rows.Count > 0
        NoScheduledEvents.Visible = rows.Count = 0
        ' The localized text goes in front of whatever text the label already holds.
        NoScheduledEvents.Text = Localization.GetString("NoScheduledEvents", LocalResourceFile) & " " & NoScheduledEvents.Text
    End Sub

End Class
