' Holds the engine host's per-profile settings, which are a GUID and a logging level, and keeps
' them in an XML file in the profile's local files directory. LoadProfile must run first. It sets
' the profile name, creates the directory if needed, copies a settings file from the older
' version's directory when none exists, and reads the values, falling back to a new GUID and
' Normal logging. SaveProfile writes to the filename that LoadProfile chose and merges into the
' existing document, so other elements survive. Changes to ProfileName and LoggingLevel raise
' PropertyChanged for bound views.
Imports System.ComponentModel
Imports GaldeLio.MyriadMediaEngineCore6



Public Class EngineHostSettings
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' The PropertyChanged event
    ''' </summary>

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Allows the notify of property changes to be called from descendant classes
    ''' </summary>
    ''' <param name="propName">Name of the property to notify of a change</param>
    ''' <remarks>used to get around the problem of the protected interface call from the EngineHostSettings class</remarks>

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))

    End Sub


    Private _ProfileName As String
    ''' <summary>
    ''' Stays empty until a profile is set, and SaveProfile refuses to write while it is empty.
    ''' </summary>
    Private _SettingsFilename As String = ""
    Private _Guid As Guid
    Private _LoggingLevel As MediaEngCoreShared.LoggingLevelEnum = MediaEngCoreShared.LoggingLevelEnum.Normal
    Public Function LoadProfile(profileName As String, silentMode As Boolean) As Boolean

        Me.ProfileName = profileName
        Dim directoryPath As String = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Myriad6)

        Try

            If System.IO.Directory.Exists(directoryPath) = False Then

                ___BRDebug.Append("Creating " & directoryPath, DebugMode.Information, DebugIndent.None)
                System.IO.Directory.CreateDirectory(directoryPath)

            End If

        Catch ex As Exception
            '
            'Failed to create directory
            '
            ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, directoryPath), ex, silentMode)

            ' Returning here leaves Guid and LoggingLevel with whatever values they held before
            ' the call.
            Return False

        End Try

        _SettingsFilename = System.IO.Path.Combine(directoryPath, "MediaEngineHostSettings.xml")

        ' Only a missing file is seeded from the older version's directory, so an existing file is
        ' never replaced.
        If System.IO.File.Exists(_SettingsFilename) = False Then
            '
            'Try to copy one from previous version if it exists
            '
            Dim copyFromFilename As String = System.IO.Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Myriad5), "MediaEngineHostSettings.xml")

            If ___BRGeneral.CheckFileExists(copyFromFilename) Then

                Try

                    ' A failed copy is ignored, and loading then continues as if no file had
                    ' existed.
                    System.IO.File.Copy(copyFromFilename, _SettingsFilename)

                Catch ex As Exception
                    '
                    'we tried to copy an old file but failed - never mind
                    '
                End Try

            End If

        End If

        If System.IO.File.Exists(_SettingsFilename) Then

            Dim xElement As System.Xml.Linq.XDocument = Nothing
            Try

                ' The sharing flags let the file be read while another process holds it open for
                ' writing or deletion.
                Using fs As System.IO.FileStream = System.IO.File.Open(_SettingsFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
                    xElement = System.Xml.Linq.XDocument.Load(fs)
                End Using

            Catch ex As Exception
                ex = ex
            End Try

            If xElement IsNot Nothing Then

                Dim guidText As String = XmlFn.ReadSettingFromXml(xElement, "./guid", "")

                ' Any non-empty text is tried as a GUID, and missing or unparsable text gets a new
                ' one, so "abc" produces a new GUID.
                If guidText > "" Then

                    ' The property is passed ByRef, so VB writes the parsed value back through the
                    ' setter.
                    If Not Guid.TryParse(guidText, Me.Guid) Then

                        Me.Guid = Guid.NewGuid

                    End If

                Else

                    Me.Guid = Guid.NewGuid

                End If

                ' Normal is passed as the fallback value for the ./logging/level path.
                Me.LoggingLevel = XmlFn.ReadSettingFromXml(Of MediaEngCoreShared.LoggingLevelEnum)(xElement, "./logging/level", MediaEngCoreShared.LoggingLevelEnum.Normal)

                Return True

            End If

        End If

        ' Reached when no file exists or it could not be read, so a new GUID is made on every such
        ' load until SaveProfile writes one.
        Me.Guid = Guid.NewGuid
        Me.LoggingLevel = MediaEngCoreShared.LoggingLevelEnum.Normal


        Return True

    End Function

    Public Function SaveProfile() As Boolean

        ' Without a loaded profile there is no file to write to.
        If _SettingsFilename = "" Then Return False

        Dim xElement As System.Xml.Linq.XDocument = Nothing
        Dim rootElement As System.Xml.Linq.XElement

        If System.IO.File.Exists(_SettingsFilename) Then

            Try

                Using fs As System.IO.FileStream = System.IO.File.Open(_SettingsFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
                    xElement = System.Xml.Linq.XDocument.Load(fs)
                End Using

            Catch ex As System.Xml.XmlException
                ' A file that cannot be parsed is replaced by a new document, as LoadProfile uses
                ' the defaults for it.
            Catch ex As Exception

                ' Errors other than unparsable XML, such as an access failure, abort the save and
                ' leave the file untouched.
                ___BRDebug.ReportError(String.Format(My.Resources.MediaResources.SavingTheEngineHostSettingsToValueErrorText, _SettingsFilename), ex, False)

                Return False

            End Try

        End If

        If xElement Is Nothing Then

            xElement = New System.Xml.Linq.XDocument

            ' The guid element is written only when a new document is created, so an existing
            ' document keeps its own guid element.
            xElement.Add(New System.Xml.Linq.XElement(System.Xml.Linq.XName.Get("engineHostSettings", ""),
                         New System.Xml.Linq.XElement(System.Xml.Linq.XName.Get("guid", ""),
                         Me.Guid)))


        End If

        rootElement = xElement.Root

        Dim e As System.Xml.Linq.XElement = XmlFn.GetOrCreateElement(rootElement, "logging")

        ' Clearing the logging element first means only the current level remains, with no stale
        ' children or attributes.
        e.RemoveAll()

        e.Add(XmlFn.ToXElement(Me.LoggingLevel, "level"))

        Try

            ' Saving the root element writes the whole tree, including elements this class never
            ' reads.
            rootElement.Save(_SettingsFilename)

            Return True

        Catch ex As Exception

            ___BRDebug.ReportError(String.Format(My.Resources.MediaResources.SavingTheEngineHostSettingsToValueErrorText, _SettingsFilename), ex, False)

            Return False

        End Try


    End Function


    Public Property ProfileName() As String
        Get
            Return _ProfileName
        End Get
        Private Set(ByVal value As String)

            ' The Nothing check covers the first assignment, and setting the same name again
            ' neither notifies nor rebuilds the filename.
            If _ProfileName Is Nothing OrElse Not _ProfileName.Equals(value) Then
                _ProfileName = value
                Me.NotifyPropertyChanged("ProfileName")
                _SettingsFilename = MediaEngCoreShared.GetMyriadLocalFilesDirectory(_ProfileName, MediaEngCoreShared.MyriadVersionEnum.Myriad6) & "\MediaEngineHostSettings.xml"
            End If

        End Set
    End Property

    Public Function GetSettingsFilename() As String

        Return _SettingsFilename

    End Function


    ''' <summary>
    ''' The system GUID for this engine host
    ''' </summary>
    Public Property Guid As Guid
        Get
            Return _Guid
        End Get
        Set(value As Guid)
            ' Unlike the other setters, this one raises no change notification.
            _Guid = value
        End Set
    End Property


    ''' <summary>
    ''' Preferred logging level switch
    ''' </summary>
    Public Property LoggingLevel As MediaEngCoreShared.LoggingLevelEnum
        Get
            Return _LoggingLevel
        End Get
        Set(value As MediaEngCoreShared.LoggingLevelEnum)

            ' Notification fires only on an actual change, so reloading the same level stays
            ' silent.
            If Not _LoggingLevel.Equals(value) Then

                _LoggingLevel = value
                Me.NotifyPropertyChanged("LoggingLevel")

            End If

        End Set
    End Property

End Class
