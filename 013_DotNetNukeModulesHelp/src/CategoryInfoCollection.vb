''' <summary>
''' A list of categories in the order they were read.
''' </summary>
Public Class CategoryInfoCollection
    Inherits CollectionBase

    Public Sub Add(ByVal category As CategoryInfo)
        List.Add(category)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As CategoryInfo
        Get
            Return CType(List(index), CategoryInfo)
        End Get
    End Property

End Class
