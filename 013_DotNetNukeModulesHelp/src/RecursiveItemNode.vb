''' <summary>
''' A node of a tree of items; its children set their Parent and Order as they are added.
''' </summary>
Public Class RecursiveItemNode

    Private m_id As Integer
    Private m_name As String
    Private m_parent As RecursiveItemNode
    Private m_order As Integer
    Private m_childNodes As RecursiveItemNodeCollection

    Public Sub New(ByVal id As Integer, ByVal name As String)
        m_id = id
        m_name = name
        m_childNodes = New RecursiveItemNodeCollection(Me)
    End Sub

    Public ReadOnly Property Id() As Integer
        Get
            Return m_id
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return m_name
        End Get
    End Property

    Public Property Parent() As RecursiveItemNode
        Get
            Return m_parent
        End Get
        Set(ByVal Value As RecursiveItemNode)
            m_parent = Value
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

    Public ReadOnly Property ChildNodes() As RecursiveItemNodeCollection
        Get
            Return m_childNodes
        End Get
    End Property

    ''' <summary>
    ''' This node when it has the id, else the first descendant that has it, else Nothing.
    ''' </summary>
    Public Function Find(ByVal id As Integer) As RecursiveItemNode
        If m_id = id Then
            Return Me
        End If
        Return m_childNodes.FindChild(id)
    End Function

End Class
