Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' The station's log as kept in table Log: one row per item, placed by its hour (SequenceBase)
    ''' and its index in that hour.
    ''' </summary>
    Partial Public Class MyriadLog
        ''' <summary>The highest index an item can have in its hour.</summary>
        Public Const SequenceLastHourIndex As Integer = Integer.MaxValue

        Public Property Database As MyriadDatabase
        Private _OnAirControl As OnAirControl

        ''' <summary>Who controls the station on air, made for the log's database when first asked.</summary>
        Public Property OnAirControl As OnAirControl
            Get
                If _OnAirControl Is Nothing AndAlso Database IsNot Nothing Then _OnAirControl = New OnAirControl(Database, StationId)
                Return _OnAirControl
            End Get
            Set(value As OnAirControl)
                _OnAirControl = value
            End Set
        End Property

        ''' <summary>
        ''' The items from startSequence to endSequence, in log order, with their media items when
        ''' additionalInfo asks for them; only items whose title holds filter, when one is given.
        ''' Nothing when the log can't be read.
        ''' </summary>
        Public Function ReadItems(startSequence As LogItemSequence, endSequence As LogItemSequence, additionalInfo As LogItemAdditionalInfoEnum, filter As String, silentMode As Boolean) As LogItems
            Try
                Dim items As New LogItems
                Using connection = Database.GetConnection()
                    Using command As New SqlCommand("SELECT Reference, SequenceBase, SequenceIndex, MediaId, ItemType, ChainType, ItemTitle FROM Log WHERE StationId = @StationId" &
                                                    " AND (SequenceBase > @StartBase OR (SequenceBase = @StartBase AND SequenceIndex >= @StartIndex))" &
                                                    " AND (SequenceBase < @EndBase OR (SequenceBase = @EndBase AND SequenceIndex <= @EndIndex))" &
                                                    " AND (@Filter = '' OR ItemTitle LIKE '%' + @Filter + '%') ORDER BY SequenceBase, SequenceIndex", connection)
                        command.Parameters.AddWithValue("@StationId", StationId)
                        command.Parameters.AddWithValue("@StartBase", startSequence.SequenceBase)
                        command.Parameters.AddWithValue("@StartIndex", startSequence.SequenceIndex)
                        command.Parameters.AddWithValue("@EndBase", endSequence.SequenceBase)
                        command.Parameters.AddWithValue("@EndIndex", endSequence.SequenceIndex)
                        command.Parameters.AddWithValue("@Filter", If(filter, ""))
                        Using reader = command.ExecuteReader()
                            While reader.Read()
                                items.Add(New LogItem With {.Reference = reader.GetInt32(0), .ItemSequence = New LogItemSequence(reader.GetInt32(1), reader.GetInt32(2), reader.GetInt32(0)),
                                                            .MediaItem = New MyriadMediaEngineCore6.MediaItem With {.MediaId = reader.GetInt32(3)}, .ItemType = CType(reader.GetInt32(4), MyriadItemTypes),
                                                            .ChainType = CType(reader.GetInt32(5), LogItemChainTypeEnum), .ItemTitle = If(reader.IsDBNull(6), "", reader.GetString(6))})
                            End While
                        End Using
                    End Using
                End Using
                If (additionalInfo And LogItemAdditionalInfoEnum.All) <> 0 Then
                    For Each item In items
                        item.MediaItem = If(Database.Media?.ReadItem(item.MediaItem.MediaId, silentMode), item.MediaItem)
                    Next
                End If
                Return items
            Catch ex As SqlException
                ReportError($"reading the log of station {StationId}", ex, silentMode)
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
