Imports System.Data.SqlClient

Namespace GaldeLio.MyriadDatabaseCore6.Adverts
    ''' <summary>The advert bookings of a database (table AdvertLines): the stations each advert item plays on.</summary>
    Public Class AdvertsStorage
        Private ReadOnly _Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        ''' <summary>The advert item's lines, on the one station when stationId is given; Nothing (reported unless silent) when they can't be read.</summary>
        Public Async Function ReadAllAdvertLinesAsync(mediaId As Integer, stationId As Integer?, silentMode As Boolean) As Task(Of List(Of AdvertLine))
            Try
                Dim result As New List(Of AdvertLine)
                Using connection = Await _Database.GetConnectionAsync()
                    Using command As New SqlCommand("SELECT StationId FROM AdvertLines WHERE MediaId = @MediaId AND (@StationId IS NULL OR StationId = @StationId) ORDER BY Reference", connection)
                        command.Parameters.AddWithValue("@MediaId", mediaId)
                        command.Parameters.AddWithValue("@StationId", If(stationId.HasValue, CObj(stationId.Value), DBNull.Value))
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                result.Add(New AdvertLine With {.StationId = reader.GetInt32(0)})
                            End While
                        End Using
                    End Using
                End Using
                Return result
            Catch ex As Exception When TypeOf ex Is SqlException OrElse TypeOf ex Is InvalidOperationException
                ___BRDebug.ReportError("reading the advert lines of item " & mediaId, ex, silentMode)
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
