Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Security

''' <summary>
''' Settings page that picks which category module on this tab the help module uses.
''' </summary>
Public MustInherit Class Settings
	Inherits Entities.Modules.ModuleSettingsBase

#Region " Controls "

	Protected WithEvents cboModuleID As System.Web.UI.WebControls.DropDownList

#End Region

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	'The following placeholder declaration is required by the Web Form Designer.
	Private designerPlaceholderDeclaration As System.Object

#End Region

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'
		' CODEGEN: This call is required by the ASP.NET Web Form Designer.
		'
		InitializeComponent()
	End Sub

	Public Overrides Sub LoadSettings()
		Try
			' The list is bound only on first load, so the posted selection is still there
			' when UpdateSettings reads it.
			If Not Page.IsPostBack Then
				Dim objModules As ArrayList
				' A missing tabid gives CInt(Nothing) = 0.
				Dim iTabId As Integer = CInt(Request.QueryString("tabid"))
				Dim objCategories As CategoryController = New CategoryController
				objModules = objCategories.GetCategoryModules(iTabId)
				cboModuleID.DataSource = objModules
				' Items bound here must expose ModuleTitle and ModuleID properties.
				cboModuleID.DataTextField = "ModuleTitle"
				cboModuleID.DataValueField = "ModuleID"
				cboModuleID.DataBind()
			End If
		Catch exc As Exception
			'Module failed to load
			ProcessModuleLoadException(Me, exc)
		End Try
	End Sub

	''' <summary>
	''' Writes the same key to both modules to link them both ways. Choosing module 12 stores
	''' "12" on this module and "12" on module 12.
	''' </summary>
	Public Overrides Sub UpdateSettings()
		Try
			Dim objModules As New Entities.Modules.ModuleController
			'change setting of this module
			objModules.UpdateModuleSetting(ModuleId, "CategoryModuleID", cboModuleID.SelectedValue)
			'change the settings of selected module to this one
			objModules.UpdateModuleSetting(CInt(cboModuleID.SelectedValue), "CategoryModuleID", cboModuleID.SelectedValue)
			'refresh
			Response.Redirect(Globals.NavigateURL(Me.TabId), True)

		Catch exc As Exception
			'Module failed to load
			ProcessModuleLoadException(Me, exc)
		End Try

	End Sub

	Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As EventArgs)
		Try
			UpdateSettings()
		Catch exc As Exception
			'Module failed to load
			ProcessModuleLoadException(Me, exc)
		End Try
	End Sub

	Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs)

		Try
			Response.Redirect(Globals.NavigateURL(Me.TabId), True)
		Catch exc As Exception
			'Module failed to load
			ProcessModuleLoadException(Me, exc)
		End Try

	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		LoadSettings()
	End Sub

End Class
