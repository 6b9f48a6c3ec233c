Imports System.IO
Imports System.Xml.Linq

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class SharedSettings
        ''' <summary>A further media folder, holding the media items whose ids lie in its range.</summary>
        Public Class AdditionalMediaLocation
            Public Property StartMediaId As Integer
            Public Property EndMediaId As Integer
            Public Property Path As String = ""

            Public Shared Function FromXElement(element As XElement) As AdditionalMediaLocation
                Return New AdditionalMediaLocation With {
                    .StartMediaId = CInt(If(element.Attribute("startMediaId")?.Value, "0")),
                    .EndMediaId = CInt(If(element.Attribute("endMediaId")?.Value, "0")),
                    .Path = element.Value}
            End Function

            Public Function ToXElement() As XElement
                Return New XElement("location", New XAttribute("startMediaId", StartMediaId), New XAttribute("endMediaId", EndMediaId), Path)
            End Function
        End Class

        Partial Public Class FileLocationsClass
            Public Enum LocationStatusEnum
                NotSet = 0
                CouldNotCreate = 1
                CacheDirectoryReady = 2
            End Enum

            ''' <summary>The media folder that holds the item: the additional location of its range, else Media.</summary>
            Public Function GetMediaItemBaseLocation(mediaId As Integer, locationType As MyriadCore6.DataLocations.LocationTypeEnum) As String
                Dim additional = AdditionalMediaLocations.FirstOrDefault(Function(l) mediaId >= l.StartMediaId AndAlso mediaId <= l.EndMediaId)
                Return If(additional?.Path, Media)
            End Function

            ''' <summary>Makes the data folder and its Media folder (when create is set) and says whether they are ready.</summary>
            Public Function ValidateDirectories(create As Boolean) As LocationStatusEnum
                If String.IsNullOrWhiteSpace(Data) Then Return LocationStatusEnum.NotSet
                Try
                    If create Then Directory.CreateDirectory(Media)
                Catch ex As Exception
                    ReportError($"Creating {Media}", ex, True)
                    Return LocationStatusEnum.CouldNotCreate
                End Try
                If Not Directory.Exists(Media) Then Return LocationStatusEnum.CouldNotCreate
                Return LocationStatusEnum.CacheDirectoryReady
            End Function
        End Class
    End Class
End Namespace
