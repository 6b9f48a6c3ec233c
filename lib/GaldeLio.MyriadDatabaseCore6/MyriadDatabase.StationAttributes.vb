Imports System.Data.SqlClient
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadDatabase
        ''' <summary>
        ''' All stations' attributes in one list. CacheAllStationAttributesAsync replaces it
        ''' wholesale, and none of the write or delete methods in this file change it, so it
        ''' reflects the last cache call.
        ''' </summary>
        Private _StationAttributesCache As New List(Of StationAttribute)

        ''' <summary>The cached attributes of a station (see CacheAllStationAttributesAsync).</summary>
        Public ReadOnly Property StationsAttributes(stationId As Integer) As List(Of StationAttribute)
            Get
                ' Filters on every call and returns a new list, so adding to or removing from the
                ' result leaves the cache alone. A station with no cached attributes gives an
                ' empty list.
                Return _StationAttributesCache.Where(Function(a) a.StationId = stationId).ToList
            End Get
        End Property

        Public Async Function CacheAllStationAttributesAsync() As Task
            ' The -1 station with both All filters asks for every attribute, read silently. A
            ' failed read returns Nothing, which becomes an empty list so that StationsAttributes
            ' never has to deal with Nothing.
            _StationAttributesCache = If(Await ReadStationAttributesAsync(-1, MediaItemTypes.All, AttributeTypeInfo.AttributesTypeEnum.All, True), New List(Of StationAttribute))
        End Function

        ''' <summary>
        ''' Builds the query shared by the sync and async readers. Each filter is skipped when its
        ''' parameter is -1, the only value the SQL treats as "any". The caller owns the returned
        ''' command and disposes it.
        ''' </summary>
        Private Shared Function AttributeQuery(stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, connection As SqlConnection) As SqlCommand
            ' The ORDER BY fixes the order of the result lists: station, then item type, kind and
            ' number.
            Dim command As New SqlCommand("SELECT StationId, ItemType, AttributeType, AttributeNumber, Description, BackColor, Aliases FROM StationAttributes WHERE (@StationId = -1 OR StationId = @StationId) AND (@ItemType = -1 OR ItemType = @ItemType) AND (@AttributeType = -1 OR AttributeType = @AttributeType) ORDER BY StationId, ItemType, AttributeType, AttributeNumber", connection)
            command.Parameters.AddWithValue("@StationId", stationId)
            command.Parameters.AddWithValue("@ItemType", CInt(itemType))
            command.Parameters.AddWithValue("@AttributeType", CInt(attributeType))
            Return command
        End Function

        ''' <summary>
        ''' Takes IDataRecord so that both the synchronous and the asynchronous reader loops can map
        ''' rows through it.
        ''' </summary>
        Private Shared Function ReadAttribute(reader As IDataRecord) As StationAttribute
            Dim attribute As New StationAttribute(DatabaseMethods.SafeItem(reader, "StationId", 0), CType(DatabaseMethods.SafeItem(reader, "ItemType", 0), MediaItemTypes),
                                                  CType(DatabaseMethods.SafeItem(reader, "AttributeType", 0), AttributeTypeInfo.AttributesTypeEnum), DatabaseMethods.SafeItem(reader, "AttributeNumber", 0), DatabaseMethods.SafeItem(reader, "Description", ""))
            ' BackColor is stored as the ARGB integer that WriteStationAttribute writes with
            ' ToArgb. A missing value gives FromArgb(0), a fully transparent colour.
            attribute.BackColor = Drawing.Color.FromArgb(DatabaseMethods.SafeItem(reader, "BackColor", 0))
            Dim aliases = DatabaseMethods.SafeItem(reader, "Aliases", "")
            ' Aliases are stored joined by "|", as WriteStationAttribute writes them, so
            ' "Pop|Chart" gives two aliases. The empty check keeps an empty column from producing
            ' one empty alias.
            If aliases <> "" Then attribute.Aliases.AddRange(aliases.Split("|"c))
            Return attribute
        End Function

        ''' <summary>
        ''' The attributes of a station (-1: all stations) of an item type and kind (MediaItemTypes.All
        ''' and AttributesTypeEnum.All: any). Nothing when they can't be read.
        ''' </summary>
        Public Async Function ReadStationAttributesAsync(stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, silentMode As Boolean) As Task(Of List(Of StationAttribute))
            Try
                Dim result As New List(Of StationAttribute)
                Using connection = Await GetConnectionAsync()
                    Using command = AttributeQuery(stationId, itemType, attributeType, connection)
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                result.Add(ReadAttribute(reader))
                            End While
                        End Using
                    End Using
                End Using
                Return result
            Catch ex As SqlException
                ReportError("reading the station attributes", ex, silentMode)
                ' Nothing here, unlike an empty list, means the read failed.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Synchronous twin of ReadStationAttributesAsync, with the same query, mapping and error
        ''' handling, for callers that cannot await.
        ''' </summary>
        Public Function ReadStationAttributes(stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, silentMode As Boolean) As List(Of StationAttribute)
            Try
                Dim result As New List(Of StationAttribute)
                Using connection = GetConnection()
                    Using command = AttributeQuery(stationId, itemType, attributeType, connection)
                        Using reader = command.ExecuteReader()
                            While reader.Read()
                                result.Add(ReadAttribute(reader))
                            End While
                        End Using
                    End Using
                End Using
                Return result
            Catch ex As SqlException
                ReportError("reading the station attributes", ex, silentMode)
                Return Nothing
            End Try
        End Function

        ''' <summary>Adds the attribute, or updates the one with its station, item type, kind and number.</summary>
        Public Function WriteStationAttribute(attribute As StationAttribute, silentMode As Boolean) As Boolean
            Try
                Using connection = GetConnection()
                    ' An upsert keyed on station, item type, kind and number: the UPDATE runs
                    ' first, and the INSERT runs only when it touched no row.
                    Using command As New SqlCommand("UPDATE StationAttributes SET Description = @Description, BackColor = @BackColor, Aliases = @Aliases WHERE StationId = @StationId AND ItemType = @ItemType AND AttributeType = @AttributeType AND AttributeNumber = @AttributeNumber; " &
                                                    "IF @@ROWCOUNT = 0 INSERT INTO StationAttributes (StationId, ItemType, AttributeType, AttributeNumber, Description, BackColor, Aliases) VALUES (@StationId, @ItemType, @AttributeType, @AttributeNumber, @Description, @BackColor, @Aliases)", connection)
                        command.Parameters.AddWithValue("@StationId", attribute.StationId)
                        command.Parameters.AddWithValue("@ItemType", CInt(attribute.ItemType))
                        command.Parameters.AddWithValue("@AttributeType", CInt(attribute.AttributeType))
                        command.Parameters.AddWithValue("@AttributeNumber", attribute.AttributeNumber)
                        command.Parameters.AddWithValue("@Description", If(attribute.Description, ""))
                        command.Parameters.AddWithValue("@BackColor", attribute.BackColor.ToArgb)
                        ' Joined with "|" to match the split in ReadAttribute. No aliases gives an
                        ' empty string, which reads back as no aliases.
                        command.Parameters.AddWithValue("@Aliases", String.Join("|", attribute.Aliases))
                        command.ExecuteNonQuery()
                    End Using
                End Using
                Return True
            Catch ex As SqlException
                ReportError($"writing the attribute '{attribute.Description}'", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Removes the attribute's uses from MediaAttributes before the attribute itself. Those
        ''' rows are narrowed to the attribute's item type through Media.ItemType, so media of other
        ''' item types keep the same station, kind and number.
        ''' </summary>
        Public Async Function DeleteStationAttributeAsync(attribute As StationAttribute, silentMode As Boolean) As Task(Of Boolean)
            Try
                Using connection = Await GetConnectionAsync()
                    Using command As New SqlCommand("DELETE FROM MediaAttributes WHERE StationId = @StationId AND AttributeType = @AttributeType AND AttributeNumber = @AttributeNumber AND MediaId IN (SELECT MediaId FROM Media WHERE ItemType = @ItemType); " &
                                                    "DELETE FROM StationAttributes WHERE StationId = @StationId AND ItemType = @ItemType AND AttributeType = @AttributeType AND AttributeNumber = @AttributeNumber", connection)
                        command.Parameters.AddWithValue("@StationId", attribute.StationId)
                        command.Parameters.AddWithValue("@ItemType", CInt(attribute.ItemType))
                        command.Parameters.AddWithValue("@AttributeType", CInt(attribute.AttributeType))
                        command.Parameters.AddWithValue("@AttributeNumber", attribute.AttributeNumber)
                        Await command.ExecuteNonQueryAsync()
                    End Using
                End Using
                Return True
            Catch ex As SqlException
                ReportError($"deleting the attribute '{attribute.Description}'", ex, silentMode)
                Return False
            End Try
        End Function

        ''' <summary>How many media items carry the attribute; -1 when it can't be read.</summary>
        Public Function ReadItemCountUsingStationAttribute(stationId As Integer, itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer, silentMode As Boolean) As Integer
            Try
                Using connection = GetConnection()
                    ' Media is joined in only to filter by item type. An itemType that converts to
                    ' -1 counts the uses across all item types.
                    Using command As New SqlCommand("SELECT COUNT(*) FROM MediaAttributes a INNER JOIN Media m ON m.MediaId = a.MediaId WHERE a.StationId = @StationId AND a.AttributeType = @AttributeType AND a.AttributeNumber = @AttributeNumber AND (@ItemType = -1 OR m.ItemType = @ItemType)", connection)
                        command.Parameters.AddWithValue("@StationId", stationId)
                        command.Parameters.AddWithValue("@ItemType", CInt(itemType))
                        command.Parameters.AddWithValue("@AttributeType", CInt(attributeType))
                        command.Parameters.AddWithValue("@AttributeNumber", attributeNumber)
                        ' COUNT(*) always yields one row, so the scalar is never Nothing here.
                        Return CInt(command.ExecuteScalar())
                    End Using
                End Using
            Catch ex As SqlException
                ReportError("counting the items that use an attribute", ex, silentMode)
                ' -1 keeps a failed count apart from a real count of 0.
                Return -1
            End Try
        End Function

        ''' <summary>The colour a new attribute gets: one of a fixed set of colours, by its number.</summary>
        Public Shared Function GetAttributeDefaultColor(itemType As MediaItemTypes, attributeType As AttributeTypeInfo.AttributesTypeEnum, attributeNumber As Integer) As Drawing.Color
            ' Eight colours cycle by attribute number, and the item type and kind don't affect the
            ' choice.
            Dim colours = {Drawing.Color.SteelBlue, Drawing.Color.SeaGreen, Drawing.Color.Goldenrod, Drawing.Color.IndianRed, Drawing.Color.MediumPurple, Drawing.Color.Teal, Drawing.Color.Chocolate, Drawing.Color.SlateGray}
            ' Worked example: number 10 gives 10 Mod 8 = 2, Goldenrod; number -3 gives Abs 3,
            ' IndianRed; 0 and 8 both give SteelBlue.
            Return colours(Math.Abs(attributeNumber) Mod colours.Length)
        End Function
    End Class
End Namespace
