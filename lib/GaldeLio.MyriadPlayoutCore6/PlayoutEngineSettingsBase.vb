Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>The playout settings of a program that runs a media engine: which engine, and where.</summary>
    Partial Public Class PlayoutEngineSettingsBase
        Inherits PlayoutSettingsCore

        Public Sub New()
        End Sub

        Public Sub New(softwareType As LocationInfo.SoftwareTypeEnum)
            MyBase.New(softwareType)
        End Sub

        Public ReadOnly Property MediaEngineConnection As New MediaEngineConnectionSettings

        ''' <summary>The media engine's players: local (None gives the standard local players) or a remote host's.</summary>
        Public Class MediaEngineConnectionSettings
            Public Property MediaEngineType As MediaEngine.PlayerTypeEnum = MediaEngine.PlayerTypeEnum.None
            ''' <summary>
            ''' Empty by default, both here and when the profile has no remoteEngineHostAddress
            ''' element.
            ''' </summary>
            Public Property RemoteEngineHostAddress As String = ""
            Public Property AutoCloseManuallyPlayedSongs As Boolean
        End Class

        ''' <summary>
        ''' Loads the base settings first and returns False if they fail, leaving the engine and
        ''' program settings as they were. Each engine value falls back to its default when its
        ''' element is missing, and the program settings load last.
        ''' </summary>
        Protected Overrides Function LoadSettingsFromXML(xDoc As XDocument) As Boolean
            If Not MyBase.LoadSettingsFromXML(xDoc) Then Return False
            With MediaEngineConnection
                .MediaEngineType = ReadSettingFromXml(xDoc, "./mediaEngine/type", MediaEngine.PlayerTypeEnum.None)
                .RemoteEngineHostAddress = ReadSettingFromXml(xDoc, "./mediaEngine/remoteEngineHostAddress", "")
                .AutoCloseManuallyPlayedSongs = ReadSettingFromXml(xDoc, "./mediaEngine/autoCloseManuallyPlayedSongs", False)
            End With
            LoadProgramSettings(xDoc)
            Return True
        End Function

        ''' <summary>
        ''' Stores the base settings first and returns False without writing anything more if that
        ''' fails. The mediaEngine element is emptied and refilled, so children from an older
        ''' profile do not linger, and the program settings' groups are written after it.
        ''' </summary>
        Protected Overrides Function StoreSettingsIntoXML(xml As XElement) As Boolean
            If Not MyBase.StoreSettingsIntoXML(xml) Then Return False
            With MediaEngineConnection
                Dim root = GetOrCreateElement(xml, "mediaEngine")
                root.RemoveAll()
                root.Add(.MediaEngineType.ToXElement("type"), .RemoteEngineHostAddress.ToXElement("remoteEngineHostAddress"),
                         .AutoCloseManuallyPlayedSongs.ToXElement("autoCloseManuallyPlayedSongs"))
            End With
            StoreProgramSettings(xml)
            Return True
        End Function
    End Class
End Namespace
