''' <summary>
''' A category in the category tree.
''' </summary>
Public Class RecursiveCategoryItem
    Inherits RecursiveItemNode

    Private m_description As String
    Private m_isVisible As Boolean

    ''' <summary>
    ''' Id and name go to the base node, and order goes through the inherited Order property.
    ''' Description and visibility are kept only here and stay read-only after construction.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal name As String, ByVal description As String, ByVal order As Integer, ByVal isVisible As Boolean, ByVal data As CategoryInfo)
        MyBase.New(id, name)
        Me.Order = order
        m_description = description
        m_isVisible = isVisible
    End Sub

    Public ReadOnly Property Description() As String
        Get
            Return m_description
        End Get
    End Property

    Public ReadOnly Property IsVisible() As Boolean
        Get
            Return m_isVisible
        End Get
    End Property

End Class
