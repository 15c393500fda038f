''' <summary>
''' Turns data reader rows into objects: each row gets a new TObject instance, which fills itself
''' from the reader through the passed Hydrate delegate, and the reader is disposed once reading
''' ends.
''' </summary>
Public MustInherit Class AbstractHydratable

    Private Function Instance(Of TObject)() As TObject
        ' Needs a public parameterless constructor on TObject; an abstract TObject makes
        ' CreateInstance throw.
        Return CType(System.Activator.CreateInstance(GetType(TObject)), TObject)
    End Function

    ''' <summary>
    ''' Reads only the first row and returns Nothing if the reader is closed or has no rows.
    ''' </summary>
    Protected Function FillObject(Of TObject As IHydratable)(ByVal theDelegate As Hydrate, ByVal Reader As System.Data.IDataReader) As TObject
        Dim outValue As TObject = Nothing
        Using Reader
            If Not Reader.IsClosed AndAlso Reader.Read Then
                outValue = Instance(Of TObject)()
                outValue.Fill(theDelegate, Reader)
            End If
        End Using
        Return outValue
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, when the reader is closed or has no rows.
    ''' </summary>
    Protected Function FillList(Of TObject As IHydratable)(ByVal theDelegate As Hydrate, ByVal Reader As System.Data.IDataReader) As System.Collections.Generic.IList(Of TObject)
        Dim outList As New System.Collections.Generic.List(Of TObject)()
        Dim outValue As TObject
        Using Reader

            If Not Reader.IsClosed Then
                outValue = Nothing
                While Reader.Read
                    outValue = Instance(Of TObject)()
                    outValue.Fill(theDelegate, Reader)

                    outList.Add(outValue)
                End While
            End If
        End Using
        Return outList
    End Function

    ''' <summary>
    ''' Lets a Hydrate delegate reject a null target, or one that is not a TObject, by throwing.
    ''' </summary>
    Protected Shared Sub AssertInstance(Of TObject As Framework.DAL.AbstractInfo)(ByRef ObjectToHydrate As Framework.DAL.AbstractInfo)
        If (ObjectToHydrate Is Nothing) Then
            Throw New ArgumentNullException("ObjectToHydrate", "ObjectToHydrate is null")
        End If

        If (Not TypeOf ObjectToHydrate Is TObject) Then
            Throw New ArgumentException("Expected AbstractInfo to be a " & GetType(TObject).Name & " object", "ObjectToHydrate")
        End If
    End Sub

End Class
