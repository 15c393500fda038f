''' <summary>
''' A list of categories in the order they were read.
''' </summary>
Public Class CategoryInfoCollection
    Inherits List(Of CategoryInfo)

End Class
