''' <summary>
''' Fills itself by passing itself and the reader to the given delegate.
''' </summary>
Public MustInherit Class AbstractInfo

    Implements IHydratable


    Public Sub Fill(ByVal Hydrator As Hydrate, ByVal Reader As System.Data.IDataReader) Implements IHydratable.Fill
        Hydrator.Invoke(Me, Reader)
    End Sub

End Class
