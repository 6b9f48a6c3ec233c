Imports System.Data.SqlClient
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6

Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>The media items of one media item type.</summary>
    Public Class MediaSyncGroupMediaType
        Inherits MediaSyncGroupBase

        ''' <summary>
        ''' Song is the type of a new group, and ReadFromXElement passes it again as the fallback
        ''' when the XML gives no mediaItemType.
        ''' </summary>
        Private _MediaItemType As MediaItemTypes = MediaItemTypes.Song

        Public Property MediaItemType As MediaItemTypes
            Get
                Return _MediaItemType
            End Get
            Set(value As MediaItemTypes)
                _MediaItemType = value
                NotifyPropertyChanged(NameOf(MediaItemType))
                ' Description is built from MediaItemType, so its change is announced too;
                ' otherwise a display bound to Description would keep showing the old type's name.
                NotifyPropertyChanged(NameOf(Description))
            End Set
        End Property

        ''' <summary>
        ''' SyncProviderSettingsBase.ReadFromXElement creates this class, rather than a media range
        ''' group, when a group's itemType element reads MediaType.
        ''' </summary>
        Public Overrides ReadOnly Property SyncItemType As SyncItemTypesEnum = SyncItemTypesEnum.MediaType

        Public Overrides ReadOnly Property Description As String
            Get
                Return MediaItemType.ToString
            End Get
        End Property

        Protected Overrides Function MediaCondition(command As SqlCommand) As String
            ' The parameter goes onto the command passed in, so the returned fragment only works
            ' inside that same command; the type is sent as its integer value.
            command.Parameters.AddWithValue("@ItemType", CInt(MediaItemType))
            Return "ItemType = @ItemType"
        End Function

        Public Overrides Sub ReadFromXElement(element As XElement)
            ' The base settings are read first, then the type; going through the property setter
            ' raises both change notifications.
            MyBase.ReadFromXElement(element)
            MediaItemType = XmlFn.ReadSettingFromXml(element, "mediaItemType", MediaItemTypes.Song)
        End Sub

        Public Overrides Function ToXElement() As XElement
            Dim element = MyBase.ToXElement()
            ' The type is appended after the base class's elements, under the same "mediaItemType"
            ' name that ReadFromXElement reads back.
            element.Add(XmlFn.ToXElement(MediaItemType, "mediaItemType"))
            Return element
        End Function
    End Class
End Namespace
