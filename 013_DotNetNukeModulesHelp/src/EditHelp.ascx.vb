' Code-behind for the help tutorial edit page. It reads the tutorial id (TID), the category id
' (CID) and the category module id (catMID) from the request. On the first request it builds a
' checkbox tree of the active categories, fills the form and checks the categories the tutorial
' already belongs to. Update saves the tutorial through HelpController, using Add when the id is
' null and Update otherwise, and then brings its category links in line with the checked nodes.
' Delete and Cancel both return to the list with the incoming CID. The tree is built, and its
' nodes marked, only on the first request; postbacks read the tree back from view state.
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.WebControls
Imports System.Web.UI.WebControls

Public MustInherit Class HelpEdit
	Inherits Entities.Modules.PortalModuleBase
#Region " Controls "

	Protected WithEvents txtKeyWords As TextBox
	Protected WithEvents lblErrorMessage As Label
	Protected WithEvents cmdUpdate As LinkButton
       Protected WithEvents cmdCancel As LinkButton
       Protected WithEvents cmdDelete As LinkButton
	Protected WithEvents txtTitle As TextBox
	Protected WithEvents valTitle As RequiredFieldValidator
	Protected WithEvents Requiredfieldvalidator1 As RequiredFieldValidator
       Protected WithEvents valDescription As RequiredFieldValidator
	Protected WithEvents teDescription As DotNetNuke.UI.UserControls.TextEditor
	Protected WithEvents teShortDescription As DotNetNuke.UI.UserControls.TextEditor
       Protected WithEvents DORVATORTree1 As DorvatorTree

#End Region

	''' <summary>
	''' Tutorial being edited. Null.NullInteger means a new tutorial: Update then calls Add instead
	''' of Update, and Delete skips the delete call.
	''' </summary>
	Private itemId As Integer
	''' <summary>
	''' Category the user came from, passed back as cid on the redirects so the list opens at the
	''' same category.
	''' </summary>
	Private CategoryID As Integer = Null.NullInteger

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	'The following placeholder declaration is required by the Web Form Designer.
	Private designerPlaceholderDeclaration As System.Object

#End Region

#Region " Event Handlers "

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'
		' CODEGEN: This call is required by the ASP.NET Web Form Designer.
		'
		InitializeComponent()
	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Try
			' TID is read from Params, which also covers form values, while CID and catMID come
			' only from the query string; a non-numeric value makes the parse throw, and the catch
			' below handles it.
			If Not (Request.Params("TID") Is Nothing) Then
				itemId = Int32.Parse(Request.Params("TID"))
			Else
				itemId = Null.NullInteger
			End If
			If (Not (Request.QueryString("CID") Is Nothing)) Then
				CategoryID = CInt(Request.QueryString("CID"))
			Else
				CategoryID = Null.NullInteger
			End If
			If (Not (Request.QueryString("catMID") Is Nothing)) Then
				m_catModuleId = CInt(Request.QueryString("catMID"))
			Else
				m_catModuleId = Null.NullInteger
			End If

			' On the first request LoadSettings replaces the catMID value with the
			' CategoryModuleID module setting, so the query string value is kept only on
			' postbacks.
			LoadSettings()

			Dim objHelpController As HelpController = New HelpController
			Dim objTutorial As New TutorialInfo
			' InitializeTree sets the look, LoadCategories fetches the hierarchy and
			' RenderDorvatorTree turns it into nodes; this must happen before any node is marked.
			If Not Page.IsPostBack Then
                   InitializeTree()
                   LoadCategories()
                   RenderDorvatorTree()
			End If
			Dim existItems As Integer()

			If Not Page.IsPostBack Then
				' Adds a client-side confirm with the localized prompt; the delete postback is
				' cancelled if the user declines.
				cmdDelete.Attributes.Add("onClick", "javascript:return confirm('" & Localization.GetString("DeleteItem") & "');")
				If Not Null.IsNull(itemId) Then
					objTutorial = objHelpController.Get(itemId)
					If Not (objTutorial Is Nothing) Then
						txtTitle.Text = objTutorial.Title
						teShortDescription.Text = objTutorial.ShortDesc
						teDescription.Text = objTutorial.Description
						txtKeyWords.Text = objTutorial.KeyWords
						existItems = objHelpController.TutorialCategoryList(itemId)
                           ' RenderDorvatorTree must already have run, because FindNodeByKey only
                           ' searches nodes already in the tree.
                           MarkSelectedNodes(existItems)
						cmdDelete.Visible = True
					Else
						' When the id does not resolve to a tutorial, the user goes back to the
						' category list; the True argument ends the response here.
						Response.Redirect(NavigateURL(TabId, "", New String() {"cid=" & CategoryID}), True)
					End If
				End If
			End If

		Catch exc As Exception
			'Module failed to load
			ProcessModuleLoadException(Me, exc)
		End Try
	End Sub

       Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUpdate.Click
           Try
               Dim seqOrder As Integer
               If Page.IsValid Then
                   ' At least one category must be checked; otherwise the localized error is shown
                   ' and nothing is saved.
                   If DORVATORTree1.SelectedTreeNodes.Count = 0 Then
                       lblErrorMessage.Text = Localization.GetString("Error", LocalResourceFile)
                       Exit Sub
                   End If
                   Dim objTutorial As New TutorialInfo
                   ' CBO.InitializeObject gives the properties their null defaults, so fields this
                   ' page does not edit keep those values.
                   objTutorial = CType(CBO.InitializeObject(objTutorial, GetType(TutorialInfo)), TutorialInfo)
                   objTutorial.TutorialID = itemId
                   objTutorial.Title = txtTitle.Text
                   objTutorial.ShortDesc = teShortDescription.Text
                   objTutorial.Description = teDescription.Text
                   objTutorial.KeyWords = txtKeyWords.Text
                   Dim objHelpController As New HelpController()
                   If Null.IsNull(itemId) Then
                       ' Add returns the new id, which the category link calls below need.
                       itemId = objHelpController.Add(objTutorial)
                   Else
                       objHelpController.Update(objTutorial)
                   End If

                   Dim existItems As Integer()

                   existItems = objHelpController.TutorialCategoryList(itemId)

                   ' First pass: for each checked node, boolIsNew becomes True when its key is
                   ' already linked to the tutorial, and only keys not yet linked are added.
                   For Each updateNode As DotNetNuke.UI.WebControls.TreeNode In DORVATORTree1.SelectedTreeNodes
                       Dim boolIsNew As Boolean = False
                       For Each item As Integer In existItems
                           If item = CInt(updateNode.Key) Then
                               boolIsNew = True
                           End If
                       Next
                       If Not boolIsNew Then
                           objHelpController.TutorialAddToCategory(itemId, CInt(updateNode.Key), 99)
                       End If
                       ' seqOrder ends as the key of the last checked node, and the redirect opens
                       ' that category; for example, checked keys 3 then 7 redirect with cid=7.
                       seqOrder = CInt(updateNode.Key)
                   Next

                   ' Second pass: each existing link with no matching checked key (deleted stays
                   ' False) is removed. For example, existing links {2,3} and checked keys {3,7}
                   ' add 7 and delete 2.
                   For Each item As Integer In existItems
                       Dim deleted As Boolean = False
                       For Each updateNode As DotNetNuke.UI.WebControls.TreeNode In DORVATORTree1.SelectedTreeNodes
                           If item = CInt(updateNode.Key) Then
                               deleted = True
                           End If
                       Next
                       If Not deleted Then
                           objHelpController.TutorialDeleteCategory(itemId, item)
                       End If
                   Next
                   Response.Redirect(NavigateURL(TabId, "", New String() {"cid=" & seqOrder}), True)
               Else
                   ' If validation fails, nothing is saved and the user returns to the incoming
                   ' category.
                   Response.Redirect(NavigateURL(TabId, "", New String() {"cid=" & CategoryID}), True)
               End If
           Catch exc As Exception
               ProcessModuleLoadException(Me, exc)
           End Try
       End Sub

	Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
		Try
			Response.Redirect(NavigateURL(TabId, "", New String() {"cid=" & CategoryID}), True)
		Catch exc As Exception
			ProcessModuleLoadException(Me, exc)
		End Try
	End Sub

	Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
		Try
			' A new tutorial has nothing to delete, so only the redirect happens.
			If Not Null.IsNull(itemId) Then
				Dim objHelpController As New HelpController
				objHelpController.Delete(itemId)
			End If
			Response.Redirect(NavigateURL(TabId, "", New String() {"cid=" & CategoryID}), True)
		Catch exc As Exception
			ProcessModuleLoadException(Me, exc)
		End Try
	End Sub

#End Region

#Region " Methods "
	''' <summary>
	''' Reads the CategoryModuleID setting only on the first request; the text value is converted
	''' when assigned to the Integer field.
	''' </summary>
	Public Sub LoadSettings()
		Try
			If Not Page.IsPostBack Then
				m_catModuleId = CType(Settings("CategoryModuleID"), String)

			End If
		Catch exc As Exception
			'Module failed to load
			ProcessModuleLoadException(Me, exc)
		End Try
	End Sub

       ''' <summary>
       ''' Sets the tree's image paths and indent, and turns on checkboxes so several categories can
       ''' be chosen; view state keeps the nodes across postbacks.
       ''' </summary>
       Private Sub InitializeTree()
           ' initial Dnntree
           DORVATORTree1.SystemImagesPath = ResolveUrl("~/images/")
           DORVATORTree1.ImageList.Add(ResolveUrl("~/images/folder.gif"))
           DORVATORTree1.IndentWidth = 10
           DORVATORTree1.CollapsedNodeImage = ResolveUrl("~/images/max.gif")
           DORVATORTree1.ExpandedNodeImage = ResolveUrl("~/images/min.gif")
           DORVATORTree1.EnableViewState = True
           DORVATORTree1.CheckBoxes = True
       End Sub

       ''' <summary>
       ''' Category hierarchy built by LoadCategories and read by RenderDorvatorTree; it is filled
       ''' only on the first request.
       ''' </summary>
       Private m_recursiveCategoryRoot As RecursiveCategoryItem
       ''' <summary>
       ''' Module whose categories fill the tree, taken from catMID or from the CategoryModuleID
       ''' setting.
       ''' </summary>
       Dim m_catModuleId As Integer
       Private Sub LoadCategories()

           Dim objRecursiveHelper As RecursiveHelper = New RecursiveHelper
           Dim objCategories As New CategoryController
           Dim categories As CategoryInfoCollection
           ' Only the active categories of that module are fetched, and the flat list is turned
           ' into a single recursive root item.
           categories = objCategories.CategoryListActive(m_catModuleId)
           m_recursiveCategoryRoot = objRecursiveHelper.ConvertListToRecursiveItem(categories)
       End Sub

       Private Sub RenderDorvatorTree()
           Dim objRecursiveHelper As RecursiveHelper = New RecursiveHelper
           objRecursiveHelper.ConvertRecursiveItemToTreeNode(DORVATORTree1, m_recursiveCategoryRoot, False)
       End Sub

       ''' <summary>
       ''' Selects and reveals the node for each linked category id; ids with no matching node in
       ''' the tree are skipped.
       ''' </summary>
       Private Sub MarkSelectedNodes(ByVal SelectedNodes() As Integer)
           Dim selectedID As Integer
           Dim theNode As DotNetNuke.UI.WebControls.TreeNode

           For Each selectedID In SelectedNodes
               theNode = DORVATORTree1.FindNodeByKey(selectedID.ToString)
               If Not theNode Is Nothing Then 'found the corresponding node ID
                   theNode.Selected = True
                   theNode.MakeNodeVisible()
               End If
           Next
       End Sub

#End Region

   End Class
