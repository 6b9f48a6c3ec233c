Imports System.Data.SqlClient
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>The media items whose ids lie from MediaStartID to MediaEndID.</summary>
    Public Class MediaSyncGroupMediaRange
        Inherits MediaSyncGroupBase

        ''' <summary>
        ''' Nothing keeps the start at or below the end. If the start is greater, BETWEEN matches no
        ''' rows and the group is empty.
        ''' </summary>
        Private _MediaStartID As Integer
        Private _MediaEndID As Integer

        Public Property MediaStartID As Integer
            Get
                Return _MediaStartID
            End Get
            Set(value As Integer)
                _MediaStartID = value
                NotifyPropertyChanged(NameOf(MediaStartID))
                ' Description is built from both ids, so its change is announced too and lists
                ' showing it refresh.
                NotifyPropertyChanged(NameOf(Description))
            End Set
        End Property

        Public Property MediaEndID As Integer
            Get
                Return _MediaEndID
            End Get
            Set(value As Integer)
                _MediaEndID = value
                NotifyPropertyChanged(NameOf(MediaEndID))
                NotifyPropertyChanged(NameOf(Description))
            End Set
        End Property

        ''' <summary>
        ''' Fixed by the initialiser. It is the value ToXElement writes as itemType.
        ''' </summary>
        Public Overrides ReadOnly Property SyncItemType As SyncItemTypesEnum = SyncItemTypesEnum.MediaRange

        Public Overrides ReadOnly Property Description As String
            Get
                ' For example 100 and 199 give "100 - 199".
                Return $"{MediaStartID} - {MediaEndID}"
            End Get
        End Property

        ''' <summary>
        ''' Adds its parameters to the caller's command. Each ReadMediaItemsAsync call builds a new
        ''' command, so the names are never added twice to one command.
        ''' </summary>
        Protected Overrides Function MediaCondition(command As SqlCommand) As String
            command.Parameters.AddWithValue("@MediaStartID", MediaStartID)
            command.Parameters.AddWithValue("@MediaEndID", MediaEndID)
            ' BETWEEN includes both ends: 100 to 199 covers 100 ids, but only those with a row in
            ' Media.
            Return "MediaId BETWEEN @MediaStartID AND @MediaEndID"
        End Function

        ''' <summary>Every id of the range that has a media item.</summary>
        Public Async Function GetMediaIdsAsync() As Task(Of List(Of Integer))
            ' False ignores LastSyncDateUtc, so every existing id in the range is returned, not
            ' only changed ones.
            Return (Await GetMediaItemsAsync(False)).Select(Function(m) m.MediaId).ToList
        End Function

        Public Overrides Sub ReadFromXElement(element As XElement)
            MyBase.ReadFromXElement(element)
            ' The base settings are read first. Missing range values become 0, and each setter
            ' raises its change events during loading.
            MediaStartID = XmlFn.ReadSettingFromXml(element, "mediaStartId", 0)
            MediaEndID = XmlFn.ReadSettingFromXml(element, "mediaEndId", 0)
        End Sub

        Public Overrides Function ToXElement() As XElement
            Dim element = MyBase.ToXElement()
            ' The range elements are added after the base's, inside the same syncGroup element.
            element.Add(XmlFn.ToXElement(MediaStartID, "mediaStartId"), XmlFn.ToXElement(MediaEndID, "mediaEndId"))
            Return element
        End Function
    End Class
End Namespace
