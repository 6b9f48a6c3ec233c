Namespace GaldeLio.MyriadDatabaseCore6.SmartInfo
    Partial Public Class SmartInfoEngine
        ''' <summary>The program's engines this one belongs to (their settings).</summary>
        Public Property Engines As SmartInfoEngines
        ''' <summary>Whether the engine fetches its items' information from the internet.</summary>
        Public ReadOnly Property DownloadsItemInformation As Boolean

        ''' <summary>Takes the engines' setting again, after the station's settings changed.</summary>
        Public Sub SetupInternetServices(silentMode As Boolean)
            _DownloadsItemInformation = If(Engines?.DownloadItemInformation, False)
        End Sub
    End Class
End Namespace
