''' <summary>
''' Contract for objects that a Hydrate delegate fills from a data reader.
''' </summary>
Public Delegate Sub Hydrate(ByRef ObjectToHydrate As AbstractInfo, ByVal Reader As System.Data.IDataReader)

Public Interface IHydratable

    Sub Fill(ByVal Hydrator As Hydrate, ByVal Reader As System.Data.IDataReader)

End Interface
