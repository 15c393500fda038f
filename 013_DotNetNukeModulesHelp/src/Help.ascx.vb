#Region "Namespaces"
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Modules.Actions
Imports DotNetNuke.Security
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
#End Region

''' <summary>
''' Shows either the tutorial list for a category (or search results) in pnlList, or one tutorial in
''' pnlDetail. The category or search comes from another module through OnModuleCommunication or
''' from the CID query value. Editors also get reorder and refresh controls that write ViewOrder
''' back through HelpController.
''' </summary>
Public MustInherit Class Help
    Inherits PortalModuleBase
    Implements Entities.Modules.IActionable
    Implements Entities.Modules.IPortable
    Implements Entities.Modules.ISearchable
    Implements Entities.Modules.Communications.IModuleListener

#Region "Controls"
    ' Controls used in the designer
    Protected WithEvents lstTutorials As System.Web.UI.WebControls.DataList
    Protected WithEvents pnlList As System.Web.UI.WebControls.Panel
    Protected WithEvents pnlDetail As System.Web.UI.WebControls.Panel
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblDescription As System.Web.UI.WebControls.Label
    Protected WithEvents hypPrevious As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hypBack As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hypNext As System.Web.UI.WebControls.HyperLink
    Protected WithEvents LinkButton1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents cmdLeft As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cmdRight As System.Web.UI.WebControls.ImageButton
    Protected WithEvents DetailEditLink As System.Web.UI.WebControls.HyperLink
    Protected WithEvents cmdRefresh As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblCategoryName As System.Web.UI.WebControls.Label
    Protected WithEvents lblCategoryDescription As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label

    Private designerPlaceholderDeclaration As System.Object
#End Region

#Region "Private Members"
    ''' <summary>
    ''' The list last handed to lstTutorials. lstTutorials_ItemDataBound reads it to find each row's
    ''' neighbours, so it must be assigned before DataBind runs.
    ''' </summary>
    Private list As ArrayList
    Private _IsEditable As Boolean
    ''' <summary>
    ''' Null.NullInteger means no category is selected. FormatURL and EditTutorialURL put the value
    ''' into URLs as it is.
    ''' </summary>
    Private CategoryID As Integer = Null.NullInteger
    Private TutorialID As Integer = Null.NullInteger
    ''' <summary>
    ''' Only gets a value when ModuleActions is read. EditTutorialURL uses whatever is stored at
    ''' that moment.
    ''' </summary>
    Private m_catModuleId As Integer = Null.NullInteger
#End Region

#Region " Web Form Designer Generated Code "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' IsEditable is read once here, and the cached value is used later by Page_Load and
    ''' ItemDataBound.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        ' find out if the module is editable
        _IsEditable = IsEditable

        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Two sender names are handled: the plain one carries an Integer category id, and the
    ''' ".Search" one carries a String to search for. Any other sender is ignored. DirectCast throws
    ''' if the value is not of the expected type.
    ''' </summary>
    Public Sub OnModuleCommunication(ByVal s As Object, ByVal e As Entities.Modules.Communications.ModuleCommunicationEventArgs) Implements Entities.Modules.Communications.IModuleListener.OnModuleCommunication
        If e.Sender = "DotNetNuke.Modules.Help" Then
            CategoryID = DirectCast(e.Value, Integer)
            ' The refresh button keeps the category id in its CommandArgument so cmdRefresh_Click
            ' knows which category to renumber.
            cmdRefresh.CommandArgument = CategoryID.ToString()
            BindList("", CategoryID)
        ElseIf e.Sender = "DotNetNuke.Modules.Help.Search" Then
            Dim searchText As String = DirectCast(e.Value, String)
            ' Search results do not belong to one category, so there is nothing for refresh to
            ' renumber.
            cmdRefresh.Visible = False
            BindList(searchText, Null.NullInteger)
        End If
    End Sub

    ''' <summary>
    ''' Passing Null.NullInteger as the category switches to search mode with a localized heading.
    ''' Any other value loads that category's name and description and its tutorial list. Both paths
    ''' show the list panel and hide the detail panel.
    ''' </summary>
    Private Sub BindList(ByVal searchText As String, ByVal selectedCategoryID As Integer)
        Dim objHelp As New HelpController
        If selectedCategoryID = Null.NullInteger Then
            lblCategoryName.Text = Localization.GetString("lblCategoryName.Search", LocalResourceFile)
            Me.lblCategoryDescription.Text = String.Empty
            list = objHelp.SearchTutorials(searchText)
        Else
            Dim oCategoryController As New CategoryController
            Dim oCategoryInfo As CategoryInfo = oCategoryController.CategoryGet(selectedCategoryID)
            lblCategoryName.Text = oCategoryInfo.Name
            Me.lblCategoryDescription.Text = oCategoryInfo.Description
            list = objHelp.List(selectedCategoryID)
        End If

        ' The list is stored in the field before DataBind because the ItemDataBound handler reads
        ' it for every row.
        lstTutorials.DataSource = list
        lstTutorials.DataBind()
        pnlList.Visible = True
        pnlDetail.Visible = False
    End Sub

    ''' <summary>
    ''' The id pair goes into one parameter string. For example, TutorialID 5 and CategoryID 3 give
    ''' "TID=5&amp;cid=3". Page_Load finds these values again as "TID" and "CID", because
    ''' QueryString lookups ignore case.
    ''' </summary>
    Public Function FormatURL(ByVal TutorialID As Integer) As String
        Dim intTabID As Integer = TabId
        Dim ParamString As String = ""
        Dim strUrlParams As String() = {"TID=" & TutorialID & "&cid=" & CategoryID}
        Return NavigateURL(intTabID, ParamString, strUrlParams)
    End Function

    Public Function EditTutorialURL(ByVal TutorialID As String) As String
        ' For example, TutorialID "5", CategoryID 3 and m_catModuleId 7 give the extra parameters
        ' "CID=3&catMID=7" on the edit URL keyed by TID.
        Return EditUrl("TID", TutorialID, "", "CID=" & CategoryID.ToString & "&catMID=" & m_catModuleId)
    End Function

    ''' <summary>
    ''' The steps run in a set order. A pending reorder is written first, so the list bound
    ''' afterwards from CID already shows the new order. Then the detail view, on a first request
    ''' that has a TID, replaces that list. Any exception goes to ProcessModuleLoadException.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim objHelp As New HelpController
        Try
            If _IsEditable Then
                Me.cmdRefresh.Visible = True
            Else
                Me.cmdRefresh.Visible = False
            End If
            'Re-order
            Dim direction As String
            ' Reordering only happens for editors, and only when the links built in
            ' lstTutorials_ItemDataBound supplied Direction. A non-numeric id or order value makes
            ' CInt throw, and the catch block handles it.
            If _IsEditable AndAlso Not Request.QueryString("Direction") Is Nothing Then

                direction = Request.QueryString("Direction")
                Dim reorderCategoryId As Integer = CInt(Request.QueryString("CID"))
                Dim currentTutorialId, tutorialdownid, orderup, orderdown As Integer

                currentTutorialId = CInt(Request.QueryString("TutorialID"))
                orderup = CInt(Request.QueryString("ViewOrder"))
                Me.cmdRefresh.CommandArgument = reorderCategoryId.ToString()
                ' The comparison ignores case. Any Direction other than "down" is treated as up
                ' and reads the Up parameters instead.
                If LCase(direction) = "down" Then

                    tutorialdownid = CInt(Request.QueryString("TutorialDownID"))
                    orderdown = CInt(Request.QueryString("ViewOrderDown"))
                Else
                    tutorialdownid = CInt(Request.QueryString("TutorialUpID"))
                    orderdown = CInt(Request.QueryString("ViewOrderUp"))
                End If

                'update current

                Dim tutorial As TutorialInfo = objHelp.Get(currentTutorialId)
                ' The two tutorials swap ViewOrder values. For example, a current tutorial at
                ' order 2 moved down past a neighbour at order 3 gets 3, and the neighbour then
                ' gets 2.
                tutorial.ViewOrder = orderdown
                objHelp.UpdateViewOrder(tutorial, reorderCategoryId)

                'update other

                tutorial = objHelp.Get(tutorialdownid)
                tutorial.ViewOrder = orderup
                objHelp.UpdateViewOrder(tutorial, reorderCategoryId)


            End If

            If Not Request.QueryString("TID") Is Nothing Then
                TutorialID = CInt(Request.QueryString("TID"))
            Else
                TutorialID = Null.NullInteger
            End If

            ' The list is bound whenever CID is present, on postbacks too. cmdRefresh keeps the id
            ' for renumbering.
            If Not Request.QueryString("CID") Is Nothing Then
                CategoryID = CInt(Request.QueryString("CID"))
                BindList("", CategoryID)
                Me.cmdRefresh.CommandArgument = CategoryID.ToString()
            Else
                CategoryID = Null.NullInteger
            End If

            ' The detail view only appears on a first request that names a tutorial. It hides the
            ' list panel that BindList may have just shown.
            If Not Page.IsPostBack And TutorialID <> Null.NullInteger Then

                Dim theTutorial As TutorialInfo = objHelp.Get(TutorialID)

                If Not theTutorial Is Nothing Then

                    ' Bind the Tutorial to the page
                    Dim navList As ArrayList = objHelp.List(CategoryID)
                    ' Neighbours are looked up in the same category list, so the previous and next
                    ' links stay within the category.
                    Dim ntut As TutorialInfo = objHelp.NextTutorialID(TutorialID, navList)
                    Dim pteur As TutorialInfo = objHelp.PreviousTutorialID(TutorialID, navList)

                    ' No previous tutorial means the current one is first, so its link is hidden.
                    ' The same holds for the next link at the end of the list.
                    If pteur Is Nothing Then
                        Me.hypPrevious.Visible = False
                    Else
                        'Populate Hyperlink
                        Me.hypPrevious.NavigateUrl = FormatURL(pteur.TutorialID)
                    End If
                    If ntut Is Nothing Then
                        Me.hypNext.Visible = False
                    Else
                        'Populate Hyperlink
                        Me.hypNext.NavigateUrl = FormatURL(ntut.TutorialID)
                    End If

                    ' The back link carries only cid, so the next Page_Load binds the list and
                    ' skips the detail view.
                    Me.hypBack.NavigateUrl = NavigateURL(TabId, "", New String() {"&cid=" & CategoryID})
                    Me.lblTitle.Text = theTutorial.Title
                    ' The stored description is HTML-decoded so the label renders it as markup.
                    Me.lblDescription.Text = Server.HtmlDecode(theTutorial.Description)
                    Me.pnlList.Visible = False
                    Me.pnlDetail.Visible = True

                    ' Manage Security
                    Me.DetailEditLink.Visible = IsEditable
                    Me.DetailEditLink.NavigateUrl = EditTutorialURL(TutorialID.ToString)
                End If
            End If

        Catch exc As Exception    'Module failed to load
            ProcessModuleLoadException(Me, exc)
        End Try

    End Sub
    ''' <summary>
    ''' Editors get up and down links on each row. Each link carries both tutorial ids and their
    ''' current ViewOrder values, so Page_Load can swap them without reading the neighbour first.
    ''' Neighbours come from the list field set by BindList.
    ''' </summary>
    Private Sub lstTutorials_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs) Handles lstTutorials.ItemDataBound
        If _IsEditable Then
            Dim up, down As System.Web.UI.WebControls.HyperLink
            up = CType(e.Item.FindControl("viewOrderUp"), System.Web.UI.WebControls.HyperLink)
            down = CType(e.Item.FindControl("viewOrderDown"), System.Web.UI.WebControls.HyperLink)
            Dim tid, order As Integer
            tid = CInt(DataBinder.Eval(e.Item.DataItem, "TutorialID"))
            order = CInt(DataBinder.Eval(e.Item.DataItem, "ViewOrder"))

            Dim objHelp As New HelpController()
            Dim nTut As TutorialInfo = objHelp.NextTutorialID(tid, list)
            Dim pTut As TutorialInfo = objHelp.PreviousTutorialID(tid, list)
            If pTut Is Nothing Then
                up.Visible = False
            ElseIf Not (up Is Nothing) Then
                ' For example, tutorial 8 at order 4 with a previous tutorial 6 at order 3 yields
                ' TutorialID=8, TutorialUpID=6, ViewOrder=4, ViewOrderUp=3 and Direction=Up.
                up.NavigateUrl = NavigateURL(TabId, "", "cid=" & CategoryID, "TutorialID=" & tid, "TutorialUpID=" & pTut.TutorialID, "ViewOrder=" & order, "ViewOrderUp=" & pTut.ViewOrder, "Direction=Up")
            End If

            If nTut Is Nothing Then
                down.Visible = False
            Else
                down.NavigateUrl = NavigateURL(TabId, "", "cid=" & CategoryID, "TutorialID=" & tid, "TutorialDownID=" & nTut.TutorialID, "ViewOrder=" & order, "ViewOrderDown=" & nTut.ViewOrder, "Direction=Down")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renumbers the category's tutorials as 0, 1, 2, and so on, in the order objHelp.List returns
    ''' them. For example, three tutorials get the orders 0, 1 and 2. It then redirects to the
    ''' category list with the response ended.
    ''' </summary>
    Private Sub cmdRefresh_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdRefresh.Click

        Try
            ' An empty CommandArgument means no category is known (for example after a search), so
            ' the click does nothing.
            If cmdRefresh.CommandArgument <> "" Then
                Dim objHelp As New HelpController()
                list = objHelp.List(CInt(cmdRefresh.CommandArgument))
                Dim i As Integer
                For i = 0 To list.Count - 1
                    Dim Tutorial As TutorialInfo = CType(list(i), TutorialInfo)
                    Tutorial.ViewOrder = i
                    objHelp.UpdateViewOrder(Tutorial, CInt(cmdRefresh.CommandArgument))
                Next
                Response.Redirect(NavigateURL(TabId, "", "cid=" & cmdRefresh.CommandArgument), True)
            End If
        Catch exc As Exception    'Module failed to load
            ProcessModuleLoadException(Me, exc)
        End Try

    End Sub
#End Region

#Region "Public Methods"
    Public ReadOnly Property ModuleActions() As ModuleActionCollection Implements Entities.Modules.IActionable.ModuleActions
        Get
            ' Reading this property also sets m_catModuleId, which EditTutorialURL later puts into
            ' its URLs.
            m_catModuleId = CInt(Settings.Item("CategoryModuleID"))

            Dim Actions As New ModuleActionCollection
            ' A single AddContent action for users with Edit access, pointing at the edit control
            ' with catMID set to the category module id.
            Actions.Add(GetNextActionID, Localization.GetString("AddContent.Action", LocalResourceFile), ModuleActionType.AddContent, "", "", EditUrl("catMID", (m_catModuleId.ToString)), False, SecurityAccessLevel.Edit, True, False)
            Return Actions
        End Get
    End Property

    Public Function ExportModule(ByVal ModuleID As Integer) As String Implements Entities.Modules.IPortable.ExportModule

    End Function

    Public Sub ImportModule(ByVal ModuleID As Integer, ByVal Content As String, ByVal Version As String, ByVal UserID As Integer) Implements DotNetNuke.Entities.Modules.IPortable.ImportModule

    End Sub

#Region " ISearchable Implementation "

    Public Function GetSearchItems(ByVal ModInfo As ModuleInfo) As Services.Search.SearchItemInfoCollection Implements Entities.Modules.ISearchable.GetSearchItems

    End Function

#End Region

#End Region


End Class
