Imports System.IO
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadPlayoutCore6.AutoPlayer
    ''' <summary>
    ''' The list a station's auto player plays: media ids, kept as AutoPlayer-S{station}.xml
    ''' (&lt;autoPlayer&gt;&lt;mediaId&gt;…&lt;/mediaId&gt;&lt;/autoPlayer&gt;) in the profile's local folder.
    ''' </summary>
    Public Class AutoPlayerSettings
        Private ReadOnly _Context As AutoPlayerContext

        Public Sub New(context As AutoPlayerContext)
            _Context = context
        End Sub

        Public ReadOnly Property MediaIds As New List(Of Integer)

        Private ReadOnly Property FileName As String
            Get
                Return Path.Combine(Profiles.GetLocalProfileDirectory(_Context.SharedSettings?.ProfileName, ""), $"AutoPlayer-S{_Context.StationId:000}.xml")
            End Get
        End Property

        ''' <summary>Reads the station's list; True when a list was read (none yet leaves it empty).</summary>
        Public Function ReadAsync(context As AutoPlayerContext) As Task(Of Boolean)
            Return Task.Run(Function()
                                MediaIds.Clear()
                                If Not File.Exists(FileName) Then Return False
                                Try
                                    MediaIds.AddRange(XDocument.Load(FileName).Root.Elements("mediaId").Select(Function(e) CInt(e)))
                                    Return True
                                Catch ex As Exception
                                    ReportError($"Reading the auto player list {FileName}", ex, context.CmdLineSilent)
                                    Return False
                                End Try
                            End Function)
        End Function

        ''' <summary>Keeps the list in the station's file; False when it could not be written.</summary>
        Public Function Write() As Boolean
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(FileName))
                Dim xDoc As New XDocument(New XElement("autoPlayer", MediaIds.Select(Function(id) New XElement("mediaId", id))))
                xDoc.Save(FileName)
                Return True
            Catch ex As Exception
                ReportError($"Writing the auto player list {FileName}", ex, _Context.CmdLineSilent)
                Return False
            End Try
        End Function
    End Class
End Namespace
