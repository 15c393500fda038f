' Edits the settings of an events list module: LoadSettings fills the controls from the stored
' module settings on the first request, and UpdateSettings writes them back through
' ModuleController. The displayed fields are chosen with two list boxes of "code - label" items
' that four link buttons move between, and each move re-sorts the receiving box by text through
' ListItemComparer. Field "3" starts in the assigned box on first load, and the remove handlers
' keep it there. BindAvailableEventss fills the source-module drop-down from
' EventsMasterAvailableModules, with a localized "None" item of value "0" on top.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DotNetNuke
Imports DotNetNuke.Entities
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Modules.Events
Imports DotNetNuke.Modules.Events.Business
Imports DotNetNuke.Entities.Modules
''' <summary>
''' Settings control for the list; the base class calls LoadSettings to show values and
''' UpdateSettings to save them.
''' </summary>
Public MustInherit Class EventsListSettings
    Inherits ModuleSettingsBase

    Protected WithEvents ddlPortalEvents As System.Web.UI.WebControls.DropDownList
    Protected WithEvents rblShowHeader As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents txtDaysBefore As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents txtDaysAfter As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label8 As System.Web.UI.WebControls.Label
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    Protected WithEvents txtNumEvents As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label
    Protected WithEvents Label9 As System.Web.UI.WebControls.Label
    Protected WithEvents txtEventDays As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label10 As System.Web.UI.WebControls.Label
    Protected WithEvents rblSelectionTypeDays As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rblSelectionTypeEvents As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents lstAssigned As System.Web.UI.WebControls.ListBox
    Protected WithEvents cmdRemoveAll As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdAddAll As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdRemove As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdAdd As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lstAvailable As System.Web.UI.WebControls.ListBox
    Protected WithEvents chkToolTip As System.Web.UI.WebControls.CheckBox
    Protected WithEvents plAvailable As System.Web.UI.WebControls.Label
    Protected WithEvents plSelected As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Supplies the candidate event modules for the drop-down in BindAvailableEventss.
    ''' </summary>
    Private objCtlMasterEvents As New Events.Business.EventMasterController
    Private objMasterEvents As New Events.EventMasterInfo

    ''' <summary>
    ''' Scratch lists used only on the first request to seed the two list boxes; after that the list
    ''' boxes themselves carry the field choice across postbacks.
    ''' </summary>
    Private AvailableFields As New ArrayList
    Private SelectedFields As New ArrayList

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs InitializeComponent, which is empty here.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    'This is the one that implements the abstract method from the base class
    Public Overrides Sub LoadSettings()
        ' Tooltips are set on every request, outside the postback check, so they are present after
        ' each postback too.
        Me.cmdAdd.ToolTip = Localization.GetString("Add", LocalResourceFile)
        Me.cmdAddAll.ToolTip = Localization.GetString("AddAll", LocalResourceFile)
        Me.cmdRemove.ToolTip = Localization.GetString("Remove", LocalResourceFile)
        Me.cmdRemoveAll.ToolTip = Localization.GetString("RemoveAll", LocalResourceFile)

        If Page.IsPostBack = False Then

            ' The stored value is a ";"-joined list of field codes, as UpdateSettings writes it. A
            ' missing setting casts to Nothing, which VB compares equal to "", so it takes the
            ' Else branch and all of fields 1, 2 and 4 start as available.
            If CType(Settings("EventsListFields"), String) <> "" Then
                ' Each code is found with LastIndexOf over the whole string, so any occurrence of
                ' the digit counts; for "3;4", field 4 is selected and fields 1 and 2 are
                ' available.
                If CType(Settings("EventsListFields"), String).LastIndexOf("1") > -1 Then
                    SelectedFields.Add("1" & " - " & Localization.GetString("1", LocalResourceFile))
                Else
                    AvailableFields.Add("1" & " - " & Localization.GetString("1", LocalResourceFile))
                End If
                If CType(Settings("EventsListFields"), String).LastIndexOf("2") > -1 Then
                    SelectedFields.Add("2" & " - " & Localization.GetString("2", LocalResourceFile))
                Else
                    AvailableFields.Add("2" & " - " & Localization.GetString("2", LocalResourceFile))
                End If
                If CType(Settings("EventsListFields"), String).LastIndexOf("4") > -1 Then
                    SelectedFields.Add("4" & " - " & Localization.GetString("4", LocalResourceFile))
                Else
                    AvailableFields.Add("4" & " - " & Localization.GetString("4", LocalResourceFile))
                End If
            Else
                AvailableFields.Add("1" & " - " & Localization.GetString("1", LocalResourceFile))
                AvailableFields.Add("2" & " - " & Localization.GetString("2", LocalResourceFile))
                AvailableFields.Add("4" & " - " & Localization.GetString("4", LocalResourceFile))
            End If
            ' Field 3 is assigned whatever the stored string holds.
            SelectedFields.Add("3" & " - " & Localization.GetString("3", LocalResourceFile))

            lstAvailable.DataSource = AvailableFields
            lstAvailable.DataBind()
            ' Sorting by text puts items in code order, because every text begins with its digit;
            ' "1 - ..." sorts before "2 - ...".
            Sort(lstAvailable)

            lstAssigned.DataSource = SelectedFields
            lstAssigned.DataBind()
            Sort(lstAssigned)

            ' Any value other than the days radio's value, including a missing setting, selects
            ' the events radio.
            If CType(Settings("EventsListSelectType"), String) = rblSelectionTypeDays.Value Then
                rblSelectionTypeDays.Checked = True
            Else
                rblSelectionTypeEvents.Checked = True
            End If

            ' Only the exact string "No" selects item 0; anything else, including a missing
            ' setting, selects item 1.
            If CType(Settings("EventsListShowHeader"), String) = "No" Then
                rblShowHeader.Items(0).Selected = True
            Else
                rblShowHeader.Items(1).Selected = True
            End If

            ' UpdateSettings stores Boolean.ToString output ("True"/"False"), which CType parses
            ' back; a non-Boolean string would throw InvalidCastException here.
            If CType(Settings("eventtooltip"), String) <> "" Then
                chkToolTip.Checked = CType(Settings("eventtooltip"), Boolean)
            Else
                chkToolTip.Checked = False
            End If

            ' An empty or missing value leaves the text box at its markup default.
            If CType(Settings("EventsListBeforeDays"), String) <> "" Then txtDaysBefore.Text = CType(Settings("EventsListBeforeDays"), String)
            If CType(Settings("EventsListAfterDays"), String) <> "" Then txtDaysAfter.Text = CType(Settings("EventsListAfterDays"), String)
            If CType(Settings("EventsListNumEvents"), String) <> "" Then txtNumEvents.Text = CType(Settings("EventsListNumEvents"), String)
            If CType(Settings("EventsListEventDays"), String) <> "" Then txtEventDays.Text = CType(Settings("EventsListEventDays"), String)

            ' The drop-down is built and selected from the stored setting on the first request
            ' only, so a choice made before a postback is kept.
            BindAvailableEventss()

        End If

    End Sub

    ''' <summary>
    ''' Saves every control's value under its module setting key; values are stored exactly as
    ''' entered, after trimming.
    ''' </summary>
    Public Overrides Sub UpdateSettings()
        Dim objModules As New ModuleController
        Dim fields As String = ""

        Dim li As ListItem
        ' Only the first character of each assigned item is kept, so items "1 - ..." and "3 - ..."
        ' give "1;3". This relies on each code being a single digit.
        For Each li In lstAssigned.Items
            If fields.Length > 0 Then
                fields += ";" & li.Text.Substring(0, 1)
            Else
                fields = li.Text.Substring(0, 1)
            End If
        Next
        objModules.UpdateModuleSetting(ModuleId, "EventsListFields", fields)
        If rblSelectionTypeDays.Checked Then
            objModules.UpdateModuleSetting(ModuleId, "EventsListSelectType", rblSelectionTypeDays.Value)
        Else
            objModules.UpdateModuleSetting(ModuleId, "EventsListSelectType", rblSelectionTypeEvents.Value)
        End If
        If rblShowHeader.Items(0).Selected = True Then
            objModules.UpdateModuleSetting(ModuleId, "EventsListShowHeader", rblShowHeader.Items(0).Value)
        Else
            objModules.UpdateModuleSetting(ModuleId, "EventsListShowHeader", rblShowHeader.Items(1).Value)
        End If

        objModules.UpdateModuleSetting(ModuleId, "eventtooltip", chkToolTip.Checked.ToString)
        objModules.UpdateModuleSetting(ModuleId, "EventsListBeforeDays", txtDaysBefore.Text.Trim.ToString)
        objModules.UpdateModuleSetting(ModuleId, "EventsListAfterDays", txtDaysAfter.Text.Trim.ToString)
        objModules.UpdateModuleSetting(ModuleId, "EventsListNumEvents", txtNumEvents.Text.Trim.ToString)
        objModules.UpdateModuleSetting(ModuleId, "EventsListEventDays", txtEventDays.Text.Trim.ToString)

        ' A "None" choice stores "0", the value BindAvailableEventss gave that item.
        objModules.UpdateModuleSetting(ModuleId, "EventsListModuleID", ddlPortalEvents.SelectedItem.Value)
    End Sub

    ''' <summary>
    ''' Reloads the drop-down from the controller and then restores the stored selection.
    ''' </summary>
    Private Sub BindAvailableEventss()
        'The code in this sub routine does the following
        '(1) Populate the Events for this PORTAL
        '(2) Select the Events module stored in the settings
        Dim myAdmins As New ArrayList

        myAdmins = objCtlMasterEvents.EventsMasterAvailableModules(PortalId, ModuleId)

        ddlPortalEvents.DataTextField = "SubEventTitle"
        ddlPortalEvents.DataValueField = "SubEventID"
        ddlPortalEvents.DataSource = Nothing
        ddlPortalEvents.DataBind()
        ddlPortalEvents.DataSource = myAdmins
        ddlPortalEvents.DataBind()

        ' "None" goes in at index 0, after binding, so data binding does not drop it.
        ddlPortalEvents.Items.Insert(0, New ListItem(Localization.GetString("None", LocalResourceFile), "0"))
        ' With no stored module id, "None" is selected explicitly.
        If Settings("EventsListModuleID") Is Nothing Then
            ddlPortalEvents.Items.FindByValue("0").Selected = True
        Else
            ' The stored value is compared with the localized "None" text, but a stored "0" still
            ' matches the None item through FindByValue below.
            If CType(Settings("EventsListModuleID"), String) <> Localization.GetString("None", LocalResourceFile) Then
                Dim storedItem As ListItem = ddlPortalEvents.Items.FindByValue(CType(Settings("EventsListModuleID"), String))
                ' A stored id that is no longer in the list leaves no item explicitly selected,
                ' and the drop-down then shows its first item, "None".
                If Not storedItem Is Nothing Then storedItem.Selected = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' The items are copied to an ArrayList first because removing from lstAvailable.Items while
    ''' enumerating it would break the enumeration.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click

        'Copy the Available Listbox to an Array
        Dim list As New ArrayList
        Dim item As ListItem
        For Each item In lstAvailable.Items
            list.Add(item)
        Next

        For Each item In list
            If item.Selected Then
                lstAvailable.Items.Remove(item)
                lstAssigned.Items.Add(item)
            End If
        Next

        ' The moved ListItem objects keep Selected = True, so both boxes are cleared to leave no
        ' stale highlight. Only lstAssigned needs sorting, because removals keep the remaining
        ' available items in order.
        lstAvailable.ClearSelection()
        lstAssigned.ClearSelection()
        Sort(lstAssigned)

    End Sub

    ''' <summary>
    ''' Moves the selected assigned items back to available, except field 3.
    ''' </summary>
    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemove.Click

        'Copy the Assigned Listbox to an Array
        Dim list As New ArrayList
        Dim item As ListItem
        For Each item In lstAssigned.Items
            ' Items starting with "3" are never copied, so field 3 cannot be removed even if it is
            ' selected.
            If Not item.Text.StartsWith("3") Then
                list.Add(item)
            End If
        Next

        For Each item In list
            If Not item.Text.StartsWith("3") Then
                If item.Selected Then
                    lstAssigned.Items.Remove(item)
                    lstAvailable.Items.Add(item)
                End If
            End If
        Next

        lstAvailable.ClearSelection()
        lstAssigned.ClearSelection()
        Sort(lstAvailable)

    End Sub

    ''' <summary>
    ''' Enumerating lstAvailable while adding to the other box is allowed; lstAvailable is cleared
    ''' only after the loop ends.
    ''' </summary>
    Private Sub cmdAddAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddAll.Click

        Dim li As ListItem
        For Each li In lstAvailable.Items
            lstAssigned.Items.Add(li)
        Next
        lstAvailable.Items.Clear()

        lstAvailable.ClearSelection()
        lstAssigned.ClearSelection()
        Sort(lstAssigned)

    End Sub

    ''' <summary>
    ''' Every item except field 3 goes back to available, and then the assigned box is rebuilt with
    ''' one fresh field-3 item, so exactly one such item remains.
    ''' </summary>
    Private Sub cmdRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveAll.Click

        Dim li As ListItem
        For Each li In lstAssigned.Items
            If Not li.Text.StartsWith("3") Then
                lstAvailable.Items.Add(li)
            End If
        Next
        lstAssigned.Items.Clear()
        ' The text is rebuilt from the resource string in the same "3 - label" form that
        ' LoadSettings uses.
        lstAssigned.Items.Add("3" & " - " & Localization.GetString("3", LocalResourceFile))

        lstAvailable.ClearSelection()
        lstAssigned.ClearSelection()
        Sort(lstAvailable)

    End Sub

    ''' <summary>
    ''' Reorders a list box in place by copying its items out, sorting them, clearing the box and
    ''' adding them back; the same ListItem objects, with their Selected state, are reused.
    ''' </summary>
    Private Sub Sort(ByVal ctlListBox As ListBox)

        'Copy the ListBox to an Array
        Dim list As New ArrayList
        Dim item As ListItem
        For Each item In ctlListBox.Items
            list.Add(item)
        Next

        'Sort the Array
        list.Sort(New ListItemComparer)

        'Clear the Listbox
        ctlListBox.Items.Clear()

        'Add the Items in the Array to the Listbox
        For Each item In list
            ctlListBox.Items.Add(item)
        Next

    End Sub

End Class

''' <summary>
''' Orders ListItems for ArrayList.Sort by their Text alone.
''' </summary>
Public Class ListItemComparer
    'Class to sort an ArrayList the way we want
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        ' An argument that is not a ListItem throws InvalidCastException here.
        Dim a1 As ListItem = CType(x, ListItem)
        Dim b1 As ListItem = CType(y, ListItem)

        Dim ci As New CaseInsensitiveComparer

        ' The comparison ignores case; "1 - b" against "2 - A" gives a negative result, so the
        ' leading code digit decides the order before the label does.
        Return ci.Compare(a1.Text, b1.Text)

    End Function

End Class
