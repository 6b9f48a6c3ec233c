Imports System.ComponentModel
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadSyncCore6
    ''' <summary>
    ''' The settings of a sync provider, with its sync groups, kept as XML: the element's children
    ''' hold the values, and "syncItems" holds a "syncGroup" element for each group.
    ''' </summary>
    Public Class SyncProviderSettingsBase
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Only these two settings have backing fields, because only their setters raise
        ''' PropertyChanged; changing any auto property raises nothing.
        ''' </summary>
        Private _TransferDBBackups As Boolean
        Private _TransferDBBackupsSourcePath As String = ""

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property AutoStart As Boolean = True
        Public Property IsEnabled As Boolean = True
        Public Property IsCollapsed As Boolean
        ''' <summary>
        ''' Unless the XML gives another value, the provider checks every 60 seconds.
        ''' </summary>
        Public Property CheckInterval As TimeSpan = TimeSpan.FromSeconds(60)
        Public Property KeepDeletedRemoteItems As Boolean = True
        ''' <summary>
        ''' The default is the system temp folder at the moment the object is created.
        ''' </summary>
        Public Property TempFolder As String = IO.Path.GetTempPath
        Public Property TransferDBBackupsMins As Integer = 60
        ''' <summary>
        ''' ReadFromXElement clears and refills this list rather than replacing it, so code that
        ''' holds a reference to it sees the loaded groups.
        ''' </summary>
        Public Property MediaSyncItems As New List(Of MediaSyncGroupBase)

        Public Property TransferDBBackups As Boolean
            Get
                Return _TransferDBBackups
            End Get
            Set(value As Boolean)
                _TransferDBBackups = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TransferDBBackups)))
            End Set
        End Property

        Public Property TransferDBBackupsSourcePath As String
            Get
                Return _TransferDBBackupsSourcePath
            End Get
            Set(value As String)
                _TransferDBBackupsSourcePath = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TransferDBBackupsSourcePath)))
            End Set
        End Property

        ''' <summary>
        ''' Each setting is read with its current value passed as the fallback, so the defaults
        ''' above, or values set earlier, are what the reader is given when an element is missing.
        ''' The scalar settings are read before the groups.
        ''' </summary>
        Public Overridable Sub ReadFromXElement(el As XElement)
            AutoStart = XmlFn.ReadSettingFromXml(el, "autoStart", AutoStart)
            IsEnabled = XmlFn.ReadSettingFromXml(el, "isEnabled", AutoStart)
            IsCollapsed = XmlFn.ReadSettingFromXml(el, "isCollapsed", IsCollapsed)
            CheckInterval = XmlFn.ReadSettingFromXml(el, "checkInterval", CheckInterval)
            KeepDeletedRemoteItems = XmlFn.ReadSettingFromXml(el, "keepDeletedRemoteItems", KeepDeletedRemoteItems)
            TempFolder = XmlFn.ReadSettingFromXml(el, "tempFolder", TempFolder)
            TransferDBBackups = XmlFn.ReadSettingFromXml(el, "transferDBBackups", TransferDBBackups)
            TransferDBBackupsMins = XmlFn.ReadSettingFromXml(el, "transferDBBackupsMins", TransferDBBackupsMins)
            TransferDBBackupsSourcePath = XmlFn.ReadSettingFromXml(el, "transferDBBackupsSourcePath", TransferDBBackupsSourcePath)

            ' Clearing first means reading twice does not duplicate groups; if there is no
            ' syncItems element, the list ends up empty.
            MediaSyncItems.Clear()
            ' The null-conditional chain plus Enumerable.Empty turns a Nothing element or a
            ' missing syncItems element into an empty loop rather than an exception. Only children
            ' named "syncGroup" are loaded; others are ignored.
            For Each groupElement In If(el?.Element("syncItems")?.Elements("syncGroup"), Enumerable.Empty(Of XElement))
                Dim group As MediaSyncGroupBase
                ' Only an itemType equal to MediaType (1, which ItemType also names) gives a type
                ' group. Every other case becomes a range group: 0, or its aliases Range,
                ' ItemRange and ByMediaID, or a missing element, which falls back to MediaRange.
                If XmlFn.ReadSettingFromXml(groupElement, "itemType", SyncItemTypesEnum.MediaRange) = SyncItemTypesEnum.MediaType Then
                    group = New MediaSyncGroupMediaType
                Else
                    group = New MediaSyncGroupMediaRange
                End If
                ' Every loaded group gets a 5-second notification delay, set before the group
                ' reads its own XML.
                group.NotificationDelay = TimeSpan.FromSeconds(5)
                group.ReadFromXElement(groupElement)
                MediaSyncItems.Add(group)
            Next
        End Sub

        ''' <summary>
        ''' Uses the same element names that ReadFromXElement reads. To load back as the same class,
        ''' each group's own ToXElement has to produce an element named "syncGroup" with an itemType
        ''' child, because this method adds neither.
        ''' </summary>
        Public Overridable Function ToXElement(name As String) As XElement
            Return New XElement(name,
                                XmlFn.ToXElement(AutoStart, "autoStart"),
                                XmlFn.ToXElement(IsEnabled, "isEnabled"),
                                XmlFn.ToXElement(IsCollapsed, "isCollapsed"),
                                XmlFn.ToXElement(CheckInterval, "checkInterval"),
                                XmlFn.ToXElement(KeepDeletedRemoteItems, "keepDeletedRemoteItems"),
                                XmlFn.ToXElement(TempFolder, "tempFolder"),
                                XmlFn.ToXElement(TransferDBBackups, "transferDBBackups"),
                                XmlFn.ToXElement(TransferDBBackupsMins, "transferDBBackupsMins"),
                                XmlFn.ToXElement(TransferDBBackupsSourcePath, "transferDBBackupsSourcePath"),
                                New XElement("syncItems", MediaSyncItems.Select(Function(g) g.ToXElement())))
        End Function
    End Class
End Namespace
