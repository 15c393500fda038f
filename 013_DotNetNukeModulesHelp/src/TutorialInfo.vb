''' <summary>
''' Data holder for one help tutorial, with a private field behind each public property and no logic
''' of its own. The full constructor assigns through the properties, and the empty one lets CBO
''' create and fill instances. The edit page calls CBO.InitializeObject on a new instance and then
''' sets only TutorialID, Title, ShortDesc, Description and KeyWords before passing it to
''' HelpController.Add or Update. The other properties keep the defaults CBO gave them.
''' </summary>
Public Class TutorialInfo
#Region " Private Members"

	Private _tutorialGUID As Guid
	''' <summary>
	''' On the edit page Null.NullInteger marks a tutorial not yet saved, which leads to Add instead
	''' of Update.
	''' </summary>
	Private _tutorialID As Integer
	Private _moduleID As Integer
	Private _title As String
	Private _productImage As String
	Private _featured As Boolean
	Private _keyWords As String
	Private _downloadName As String
	''' <summary>
	''' ShortDesc and Description are filled from the rich text editors on the edit page, so they
	''' can hold markup as well as plain text.
	''' </summary>
	Private _shortDesc As String
	Private _archive As Boolean
	Private _description As String
	Private _viewOrder As Integer
#End Region

#Region " Constructors "
	Public Sub New()
	End Sub

	''' <summary>
	''' Each argument is passed through its property setter, which only stores the value in the
	''' matching field.
	''' </summary>
	Public Sub New(ByVal tutorialGUID As Guid, ByVal tutorialID As Integer, ByVal moduleID As Integer, ByVal title As String, ByVal productImage As String, ByVal featured As Boolean, ByVal keyWords As String, ByVal downloadName As String, ByVal shortDesc As String, ByVal archive As Boolean, ByVal description As String, ByVal viewOrder As Integer)
		Me.TutorialGUID = tutorialGUID
		Me.TutorialID = tutorialID
		Me.ModuleID = moduleID
		Me.Title = title
		Me.ProductImage = productImage
		Me.Featured = featured
		Me.KeyWords = keyWords
		Me.DownloadName = downloadName
		Me.ShortDesc = shortDesc
		Me.Archive = archive
		Me.Description = description
		Me.ViewOrder = viewOrder
	End Sub
#End Region

#Region " Public Properties "
	Public Property TutorialGUID() As Guid
		Get
			Return _tutorialGUID
		End Get
		Set(ByVal Value As Guid)
			_tutorialGUID = Value
		End Set
	End Property

	Public Property TutorialID() As Integer
		Get
			Return _tutorialID
		End Get
		Set(ByVal Value As Integer)
			_tutorialID = Value
		End Set
	End Property

	Public Property ModuleID() As Integer
		Get
			Return _moduleID
		End Get
		Set(ByVal Value As Integer)
			_moduleID = Value
		End Set
	End Property

	Public Property Title() As String
		Get
			Return _title
		End Get
		Set(ByVal Value As String)
			_title = Value
		End Set
	End Property

	Public Property ProductImage() As String
		Get
			Return _productImage
		End Get
		Set(ByVal Value As String)
			_productImage = Value
		End Set
	End Property

	Public Property Featured() As Boolean
		Get
			Return _featured
		End Get
		Set(ByVal Value As Boolean)
			_featured = Value
		End Set
	End Property

	Public Property KeyWords() As String
		Get
			Return _keyWords
		End Get
		Set(ByVal Value As String)
			_keyWords = Value
		End Set
	End Property

	Public Property DownloadName() As String
		Get
			Return _downloadName
		End Get
		Set(ByVal Value As String)
			_downloadName = Value
		End Set
	End Property

	Public Property ShortDesc() As String
		Get
			Return _shortDesc
		End Get
		Set(ByVal Value As String)
			_shortDesc = Value
		End Set
	End Property

	Public Property Archive() As Boolean
		Get
			Return _archive
		End Get
		Set(ByVal Value As Boolean)
			_archive = Value
		End Set
	End Property

	Public Property Description() As String
		Get
			Return _description
		End Get
		Set(ByVal Value As String)
			_description = Value
		End Set
	End Property

	Public Property ViewOrder() As Integer
		Get
			Return _viewOrder
		End Get
		Set(ByVal Value As Integer)
			_viewOrder = Value
		End Set
	End Property
#End Region

End Class
