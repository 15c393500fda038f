' Implements a portal module control that lists events from a separate events module chosen in its
' settings. On the first request, Page_Load reads this module's settings and finds the linked
' events module. When that module is tied to a master, Page_Load fills the shared SubEvents list
' with its assigned modules, then sets up the grid header and time zone list and binds the grid.
' MasterSubEvents walks the master-assignment tree below a module recursively, using FindSubEvent
' to skip modules already in SubEvents and loading each newly met module's events for a date
' range. EventObject is a nested holder for one event's display values.
Imports System
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections

Imports DotNetNuke
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Security
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports EventsBusiness = DotNetNuke.Modules.Events.Business
Imports MasterEvents = DotNetNuke.Modules.Events
Imports DotNetNuke.Framework

Partial Public MustInherit Class EventsList
    Inherits Entities.Modules.PortalModuleBase
    Implements Entities.Modules.IActionable

    Protected WithEvents NoScheduledEvents As System.Web.UI.WebControls.Label
    Protected WithEvents lblConfigure As System.Web.UI.WebControls.Label
    Protected WithEvents cboTimeZone As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList
    Protected WithEvents lstEvents As System.Web.UI.WebControls.DataGrid

    ''' <summary>
    ''' Master assignments of the linked events module, filled in Page_Load; FindSubEvent searches
    ''' this list, so it must be loaded before MasterSubEvents can skip modules that are already
    ''' known.
    ''' </summary>
    Dim SubEvents As New ArrayList
    Dim EventEvents As New ArrayList

    Dim objEventInfoHelper As New EventsBusiness.EventInfoHelper
    Dim objCtlEvent As New EventsBusiness.EventController
    Dim objCtlMasterEvent As New EventsBusiness.EventMasterController


    Dim CurrentMonth As Integer
    Dim DisplayStartDate, DisplayEndDate As Date
    ''' <summary>
    ''' Zero means no events module is linked; Page_Load sets it from the EventsListModuleID
    ''' setting.
    ''' </summary>
    Dim EventModuleIDRef As Integer = 0

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Until the list type has been chosen in the module settings, only the configure prompt is
        ' shown and no data is read; a missing key makes the Hashtable return Nothing.
        If IsNothing(Settings.Item("EventsListSelectType")) Then
            lstEvents.Visible = False
            NoScheduledEvents.Visible = False
            lblConfigure.Visible = True
            Exit Sub
        End If

        Try

            Dim sSettings As Hashtable = Entities.Portals.PortalSettings.GetModuleSettings(ModuleId)

            ' Everything below runs only on the first request; on postbacks nothing is reread or
            ' rebound here.
            If Not Page.IsPostBack Then

                ' A missing setting converts to 0, and because Nothing for an Integer is 0, the
                ' test below only checks for a nonzero module id.
                EventModuleIDRef = sSettings("EventsListModuleID")
                If EventModuleIDRef <> Nothing Then

                    'get settings for the events module whose id we just retrieved
                    Dim dicSettings As Hashtable = Entities.Portals.PortalSettings.GetModuleSettings(EventModuleIDRef)

                    'an empty value indicates the events module is not connected to a master or other events
                    If Not dicSettings("masterEvent") = "" Then
                        ' Only a linked module with a master gets its assignments loaded;
                        ' otherwise SubEvents stays the empty list from its declaration, and
                        ' FindSubEvent finds nothing in it.
                        SubEvents = objCtlMasterEvent.EventsMasterAssignedModules(EventModuleIDRef)
                    End If

                    '** ListGrid stuff
                    If sSettings("EventsListShowHeader") = "Yes" Then
                        lstEvents.ShowHeader = True
                    End If

                    Dim ps As Entities.Portals.PortalInfo
                    Dim pc As New Entities.Portals.PortalController

                    ps = pc.GetPortal(Me.PortalId)

                    ' The page's culture name picks the language for the time zone names; the cast
                    ' requires the hosting page to derive from PageBase.
                    Dim languageIsocode As String = CType(Me.Page, PageBase).PageCulture.Name
                    ' The user's time zone, converted to a string, is passed as the value to
                    ' preselect in the list.
                    Localization.LoadTimeZoneDropDownList(Me.cboTimeZone, languageIsocode, Convert.ToString(objEventInfoHelper.UserTimeZone))
                    ' The no-events label is given the display text of the preselected time zone.
                    NoScheduledEvents.Text = cboTimeZone.SelectedItem.Text

                    ' The grid is bound only when a linked module id is set and only on the first
                    ' request.
                    BindDataGrid()

                End If
            End If

        Catch exc As Exception
            ' Any exception in the Try block hides the grid and is passed to the module load
            ' exception handler, which logs it and shows the error.
            lstEvents.Visible = False
            NoScheduledEvents.Visible = False
            lblConfigure.Visible = False
            Exceptions.ProcessModuleLoadException(Me, exc)
        End Try

    End Sub

    ''' <summary>
    ''' Returns master entries for every module assigned under SubModuleID, depth first: a child
    ''' that has a master is followed by the results of a recursive call on it. Children already in
    ''' SubEvents are not added again, but their own children are still walked. Each newly added
    ''' child also has its events loaded for startDate to endDate. Example: if A has children B
    ''' (with a master) and C (without), and B has child D, the call on A returns B, D, C when none
    ''' of them is in SubEvents.
    ''' </summary>
    Private Function MasterSubEvents(ByVal SubModuleID As Long, ByVal startDate As Date, ByVal endDate As Date) As ArrayList

        Dim SubMasterEvents As New ArrayList
        Dim NewSubs As New ArrayList
        Dim sE As MasterEvents.EventMasterInfo

        NewSubs = objCtlMasterEvent.EventsMasterAssignedModules(CInt(SubModuleID))

        Dim o As IEnumerator = NewSubs.GetEnumerator
        If Not NewSubs Is Nothing Then
            While o.MoveNext
                Dim x As MasterEvents.EventMasterInfo = CType(o.Current, MasterEvents.EventMasterInfo)

                'load settings hash table for the events module whose id we just retrieved
                Dim dicSettings As Hashtable = Entities.Portals.PortalSettings.GetModuleSettings(x.SubEventID)

                'if the next child subscriber has a master module
                If Not dicSettings("masterEvent") = "" Then

                    Dim ee As MasterEvents.EventMasterInfo = FindSubEvent(x.SubEventID)

                    If ee Is Nothing Then

                        'if the module isn't already being dealt with we add it
                        sE = objCtlMasterEvent.EventsMasterGet(Me.ModuleId, x.SubEventID)
                        ' The entry is looked up by the pair of this control's module id and the
                        ' child's id.
                        SubMasterEvents.Add(sE)
                        objEventInfoHelper.LoadEventDateRange(x.SubEventID, startDate, endDate, False)

                    End If
                    'the module is a subscriber so we execute another round with this modules id
                    SubMasterEvents.AddRange(MasterSubEvents(x.SubEventID, startDate, endDate))

                Else

                    ' A child without a master ends the walk along this branch, so no recursive
                    ' call is made.
                    Dim ee As MasterEvents.EventMasterInfo = FindSubEvent(x.SubEventID)
                    If ee Is Nothing Then

                        sE = objCtlMasterEvent.EventsMasterGet(Me.ModuleId, x.SubEventID)

                        SubMasterEvents.Add(sE)

                        objEventInfoHelper.LoadEventDateRange(x.SubEventID, startDate, endDate, False)

                    End If

                End If
            End While

        End If
        Return SubMasterEvents

    End Function

    ''' <summary>
    ''' Scans SubEvents in order and returns the first entry whose SubEventID matches. It returns
    ''' Nothing when no entry matches or when the list is Nothing. The Integer id widens to Long for
    ''' the comparison.
    ''' </summary>
    Private Function FindSubEvent(ByVal SubModuleID As Long) As MasterEvents.EventMasterInfo

        If Not SubEvents Is Nothing Then

            Dim iSubEvents As MasterEvents.EventMasterInfo
            Dim tEnum As IEnumerator = SubEvents.GetEnumerator

            While tEnum.MoveNext
                iSubEvents = CType(tEnum.Current, MasterEvents.EventMasterInfo)
                If iSubEvents.SubEventID = SubModuleID Then
                    Return iSubEvents
                End If
            End While
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' A new empty collection is returned on each read, so the module adds no items to its action
    ''' menu.
    ''' </summary>
    Public ReadOnly Property ModuleActions() As Entities.Modules.Actions.ModuleActionCollection Implements Entities.Modules.IActionable.ModuleActions 'Support IActionable
        Get
            Dim Actions As New Entities.Modules.Actions.ModuleActionCollection
            Return Actions
        End Get
    End Property

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Plain holder for one event's display values; nothing here checks that the end follows the
    ''' begin or that the URLs are set.
    ''' </summary>
    Public Class EventObject
        Private _EventID As Integer
        Private _ModuleID As Integer
        Private _EventDateBegin As Date
        Private _EventDateEnd As Date
        Private _EventTimeBegin As Date
        Private _EventName, _EventDesc As String
        Private _URL, _ImageURL As String
        Private _ImageDisplay As Boolean
        ''' <summary>
        ''' The image size defaults to 50 by 50 unless a caller sets it.
        ''' </summary>
        Private _ImageWidth As Integer = 50
        Private _ImageHeight As Integer = 50


        Public Property EventID() As Integer
            Get
                Return Me._EventID
            End Get
            Set(ByVal Value As Integer)
                Me._EventID = Value
            End Set
        End Property

        Public Property ModuleID() As Integer
            Get
                Return Me._ModuleID
            End Get
            Set(ByVal Value As Integer)
                Me._ModuleID = Value
            End Set
        End Property

        Public Property EventDateBegin() As Date
            Get
                Return Me._EventDateBegin
            End Get
            Set(ByVal Value As Date)
                Me._EventDateBegin = Value
            End Set
        End Property

        Public Property EventDateEnd() As Date
            Get
                Return Me._EventDateEnd
            End Get
            Set(ByVal Value As Date)
                Me._EventDateEnd = Value
            End Set
        End Property

        Public Property EventTimeBegin() As Date
            Get
                Return Me._EventTimeBegin
            End Get
            Set(ByVal Value As Date)
                Me._EventTimeBegin = Value
            End Set
        End Property

        Public Property EventName() As String
            Get
                Return Me._EventName
            End Get
            Set(ByVal Value As String)
                Me._EventName = Value
            End Set
        End Property

        Public Property EventDesc() As String
            Get
                Return Me._EventDesc
            End Get
            Set(ByVal Value As String)
                Me._EventDesc = Value
            End Set
        End Property

        Public Property URL() As String
            Get
                Return Me._URL
            End Get
            Set(ByVal Value As String)
                Me._URL = Value
            End Set
        End Property

        Public Property ImageURL() As String
            Get
                Return Me._ImageURL
            End Get
            Set(ByVal Value As String)
                Me._ImageURL = Value
            End Set
        End Property

        Public Property ImageDisplay() As Boolean
            Get
                Return Me._ImageDisplay
            End Get
            Set(ByVal Value As Boolean)
                Me._ImageDisplay = Value
            End Set
        End Property

        Public Property ImageWidth() As Integer
            Get
                Return Me._ImageWidth
            End Get
            Set(ByVal Value As Integer)
                Me._ImageWidth = Value
            End Set
        End Property

        Public Property ImageHeight() As Integer
            Get
                Return Me._ImageHeight
            End Get
            Set(ByVal Value As Integer)
                Me._ImageHeight = Value
            End Set
        End Property

    End Class

End Class
