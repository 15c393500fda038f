Imports System.Data
Imports CalteTec.Framework.DAL
Imports MySqlConnector
Imports Xunit

''' <summary>
''' xUnit runs the constructor before each test and Dispose after it, so every test gets its own
''' connection and a freshly seeded table.
''' </summary>
Public Class AbstractHydratableTests
    Implements IDisposable

    Public Class TrackInfo
        Inherits AbstractInfo
        Public Property TrackId As Integer
        Public Property Title As String
    End Class

    ''' <summary>
    ''' OtherInfo has no members of its own. It exists only to give HydrateTrack an AbstractInfo of
    ''' the wrong type.
    ''' </summary>
    Public Class OtherInfo
        Inherits AbstractInfo
    End Class

    ' A data store as a caller of the library writes one: readers in, filled objects out.
    Private Class TrackStore
        Inherits AbstractHydratable

        Public Function GetTrack(ByVal reader As IDataReader) As TrackInfo
            ' As the tests below show, FillObject returns the first row's object and gives Nothing
            ' when there are no rows.
            Return FillObject(Of TrackInfo)(AddressOf HydrateTrack, reader)
        End Function

        Public Function GetTracks(ByVal reader As IDataReader) As IList(Of TrackInfo)
            Return FillList(Of TrackInfo)(AddressOf HydrateTrack, reader)
        End Function

        ''' <summary>
        ''' The ByRef AbstractInfo parameter is the shape FillObject and FillList call.
        ''' AssertInstance runs before the cast, so a wrong type throws ArgumentException and
        ''' Nothing throws ArgumentNullException instead of an InvalidCastException.
        ''' </summary>
        Public Shared Sub HydrateTrack(ByRef info As AbstractInfo, ByVal reader As IDataReader)
            AssertInstance(Of TrackInfo)(info)
            Dim track = CType(info, TrackInfo)
            ' Columns are read by position, so every query must select TrackId first and Title
            ' second.
            track.TrackId = reader.GetInt32(0)
            track.Title = reader.GetString(1)
        End Sub
    End Class

    Private ReadOnly connection As MySqlConnection

    Public Sub New()
        connection = New MySqlConnection(TestSupport.SiteDatabase.ConnectionString)
        connection.Open()
        ' CREATE OR REPLACE TABLE is MariaDB syntax. Both statements go in a single command and
        ' seed the three rows the tests expect.
        Execute("CREATE OR REPLACE TABLE dal_test_track (TrackId INT PRIMARY KEY, Title VARCHAR(50));" &
                "INSERT INTO dal_test_track VALUES (1, 'One'), (2, 'Two'), (3, 'Three');")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The table is dropped before the connection is disposed, because the drop needs that
        ' connection.
        Execute("DROP TABLE IF EXISTS dal_test_track")
        connection.Dispose()
    End Sub

    Private Sub Execute(ByVal sql As String)
        Using command As New MySqlCommand(sql, connection)
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Query(ByVal sql As String) As IDataReader
        ' The reader is left open on the shared connection. MySqlConnector allows one open reader
        ' per connection, so the next Query in a test only works once FillObject or FillList has
        ' closed this one.
        Return New MySqlCommand(sql, connection).ExecuteReader()
    End Function

    <Fact>
    Public Sub FillList_FillsEveryRowFromMariaDB_AndDisposesTheReader()
        Dim reader = Query("SELECT TrackId, Title FROM dal_test_track ORDER BY TrackId")
        Dim tracks = New TrackStore().GetTracks(reader)

        Assert.Equal({"One", "Two", "Three"}, tracks.Select(Function(t) t.Title).ToArray())
        Assert.Equal({1, 2, 3}, tracks.Select(Function(t) t.TrackId).ToArray())
        ' IsClosed confirms that FillList closed the reader it was given.
        Assert.True(reader.IsClosed)
    End Sub

    <Fact>
    Public Sub FillObject_TakesTheFirstRowOnly_AndNothingWithoutRows()
        Dim store As New TrackStore()

        ' The filter returns Two and Three, and FillObject keeps only the first row, "Two".
        Assert.Equal("Two", store.GetTrack(Query("SELECT TrackId, Title FROM dal_test_track WHERE TrackId >= 2 ORDER BY TrackId")).Title)
        ' A query with no rows gives Nothing from FillObject and an empty list from FillList.
        Assert.Null(store.GetTrack(Query("SELECT TrackId, Title FROM dal_test_track WHERE TrackId > 9")))
        Assert.Empty(store.GetTracks(Query("SELECT TrackId, Title FROM dal_test_track WHERE TrackId > 9")))
    End Sub

    <Fact>
    Public Sub AssertInstance_RefusesNothingAndTheWrongType()
        Dim wrong As AbstractInfo = New OtherInfo()
        Dim missing As AbstractInfo = Nothing

        ' The reader is never read, because AssertInstance throws before any column is touched.
        Assert.Throws(Of ArgumentException)(Sub() TrackStore.HydrateTrack(wrong, Nothing))
        Assert.Throws(Of ArgumentNullException)(Sub() TrackStore.HydrateTrack(missing, Nothing))
    End Sub

End Class
