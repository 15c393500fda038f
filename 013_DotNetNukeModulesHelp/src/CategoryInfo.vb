Imports System
Imports DotNetNuke.Common.Utilities

''' <Summary>
''' Represents a tutorial category
''' </Summary>
Public Class CategoryInfo

#Region " Private Members "
    ''' <summary>
    ''' Set only through the CategoryGUID property; none of the constructors assign it.
    ''' </summary>
    Private m_categoryGUID As System.Guid
    ''' <summary>
    ''' The three-argument constructor leaves this at zero.
    ''' </summary>
    Private m_categoryID As Integer
    Private m_name As String
    Private m_description As String
    Private m_image As String
    Private m_keyWords As String
    Private m_moduleID As Integer
    ''' <summary>
    ''' Not set by the three-argument constructor, so a category built there has Order zero.
    ''' </summary>
    Private m_order As Integer
    Private m_level As Integer
    ''' <summary>
    ''' Holds the CategoryID of the parent category. RecursiveHelper looks the parent up with this
    ''' value in a tree whose root has the id Null.NullInteger, so a category with that Parent value
    ''' goes directly under the root.
    ''' </summary>
    Private m_parent As Integer
    Private m_visible As Boolean
    ''' <summary>
    ''' Only the full constructor and the property write this. Otherwise it stays False.
    ''' </summary>
    Private m_deleted As Boolean
#End Region

#Region " Properties "
    Public Property CategoryGUID() As System.Guid
        Get
            Return m_categoryGUID
        End Get
        Set(ByVal Value As System.Guid)
            m_categoryGUID = Value
        End Set
    End Property
    Public Property CategoryID() As Integer
        Get
            Return m_categoryID
        End Get
        Set(ByVal Value As Integer)
            m_categoryID = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return m_description
        End Get
        Set(ByVal Value As String)
            m_description = Value
        End Set
    End Property
    Public Property Image() As String
        Get
            Return m_image
        End Get
        Set(ByVal Value As String)
            m_image = Value
        End Set
    End Property
    Public Property KeyWords() As String
        Get
            Return m_keyWords
        End Get
        Set(ByVal Value As String)
            m_keyWords = Value
        End Set
    End Property

    Public Property ModuleID() As Integer
        Get
            Return m_moduleID
        End Get
        Set(ByVal Value As Integer)
            m_moduleID = Value
        End Set
    End Property
    Public Property Order() As Integer
        Get
            Return m_order
        End Get
        Set(ByVal Value As Integer)
            m_order = Value
        End Set
    End Property
    Public Property Level() As Integer
        Get
            Return m_level
        End Get
        Set(ByVal Value As Integer)
            m_level = Value
        End Set
    End Property
    Public Property Parent() As Integer
        Get
            Return m_parent
        End Get
        Set(ByVal Value As Integer)
            m_parent = Value
        End Set
    End Property
    Public Property Visible() As Boolean
        Get
            Return m_visible
        End Get
        Set(ByVal Value As Boolean)
            m_visible = Value
        End Set
    End Property
    Public Property Deleted() As Boolean
        Get
            Return m_deleted
        End Get
        Set(ByVal Value As Boolean)
            m_deleted = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Leaves every field at its type default: strings are Nothing, integers are zero and flags are
    ''' False. The caller must fill in whatever it needs through the properties.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <Summary>
    ''' constructor that creates a minimal default row.
    ''' </Summary>
    Public Sub New(ByVal parentId As Integer, ByVal moduleID As Integer, ByVal level As Integer)

        ' Name and Description both start as the same placeholder text. CategoryID, Order and
        ' Deleted keep their defaults.
        m_description = "New Category"
        ' Image is set to String.Empty while KeyWords takes Null.NullString, so the two empty
        ' fields come from different sources.
        m_image = String.Empty
        m_keyWords = Null.NullString
        m_parent = parentId
        m_name = "New Category"
        ' These go through the property setters, which only assign the backing fields, so the
        ' result is the same as the direct field writes around them.
        Me.Visible = True
        Me.ModuleID = moduleID
        m_level = level
    End Sub

    ''' <Summary>	
    ''' Full constructor for this object that takes all pertanent Fields
    ''' </Summary>	
    Public Sub New( _
    ByVal ID As Integer, _
    ByVal name As String, _
    ByVal description As String, _
    ByVal image As String, _
    ByVal keyWords As String, _
    ByVal viewTemplate As String, _
    ByVal prodcutViewTemplate As String, _
    ByVal moduleID As Integer, _
    ByVal order As Integer, _
    ByVal level As Integer, _
    ByVal parent As Integer, _
    ByVal visible As Boolean, _
    ByVal deleted As Boolean)

        ' Copies each parameter straight into its field with no checks. CategoryGUID is not among
        ' the parameters and keeps its default.
        m_categoryID = ID
        m_name = name
        m_description = description
        m_image = image
        m_keyWords = keyWords
        m_moduleID = moduleID
        m_order = order
        m_level = level
        m_parent = parent
        m_visible = visible
        m_deleted = deleted
    End Sub

End Class
