' Holds the playout engine's mixer and smart-info settings on top of the base engine settings. It
' can fill them from an XML document or from a legacy registry profile, write them back to XML,
' and report them as metrics. Each load and store method calls the base class first and then
' handles its own sections. Mixer and SmartInfo are read-only objects created once per instance,
' so every loader changes their properties in place and never replaces them. Only MixerType,
' DownloadItemInformation and AlwaysLoadInformation raise PropertyChanged, and only when their
' value actually changes.
Imports System.ComponentModel

Public Class PlayoutSettings
    Inherits GaldeLio.MyriadPlayoutCore6.PlayoutEngineSettingsBase

    ''' <summary>
    ''' Returns False only when the document is Nothing. The base call's result is ignored, so a
    ''' failure there still ends with True.
    ''' </summary>
    Protected Overrides Function LoadSettingsFromXML(xDoc As XDocument) As Boolean
        If xDoc Is Nothing Then Return False
        MyBase.LoadSettingsFromXML(xDoc)

        'MYRIAD-2346: Refactor of mixer settings
        With Me.Mixer
            ' The value goes through the MixerType setter, so handlers see PropertyChanged only
            ' when the loaded type differs from the current one.
            .MixerType = ReadSettingFromXml(xDoc, "./mixer/mixerType", PlayoutSettings.MixerTypeEnum.None)
            .Connection = ReadSettingFromXml(xDoc, "./mixer/connection", "")
            .Settings = ReadSettingFromXml(xDoc, "./mixer/settings", "")

            With .Behaviour
                .RestorePreviewOnFaderClose = ReadSettingFromXml(xDoc, "./mixer/behaviour/restorePreviewOnFaderClose", True)
                .RecuePlayersOnButtonPress = ReadSettingFromXml(xDoc, "./mixer/behaviour/recuePlayersOnButtonPress", False)
                .RecuePreviewPlayersOnButtonPress = ReadSettingFromXml(xDoc, "./mixer/behaviour/recuePreviewPlayersOnButtonPress", True)
                .ForceUseFaderStart = ReadSettingFromXml(xDoc, "./mixer/behaviour/forceUseFaderStart", False)
                ' Unlike the other behaviour flags, this one is not read by LoadLegacyProfile and
                ' is not reported by FillMetricsStatistics.
                .IgnoreMixerEventsInAutoFade = ReadSettingFromXml(xDoc, "./mixer/behaviour/ignoreMixerEventsInAutoFade", False)    'MYRIAD-3144
            End With

        End With

        With Me.SmartInfo
            .AlwaysLoadInformation = ReadSettingFromXml(xDoc, "./smartInfo/alwaysLoadInformation", False)
            .DownloadItemInformation = ReadSettingFromXml(xDoc, "./smartInfo/downloadItemInformation", True)
        End With

        Return True
    End Function

    ''' <summary>
    ''' Returns False only for a Nothing element. The mixer and smartInfo children are rebuilt from
    ''' the current properties on every save.
    ''' </summary>
    Protected Overrides Function StoreSettingsIntoXML(xml As XElement) As Boolean
        If xml Is Nothing Then Return False
        MyBase.StoreSettingsIntoXML(xml)

        'MYRIAD-2346: Refactor of mixer settings
        With Me.Mixer
            Dim root As XElement = GetOrCreateElement(xml, "mixer")
            ' Clearing the existing element before refilling it stops children from an earlier
            ' save from piling up beside the new ones.
            root.RemoveAll()
            root.Add(.MixerType.ToXElement("mixerType"))
            root.Add(.Connection.ToXElement("connection"))
            root.Add(.Settings.ToXElement("settings"))

            ' Built fresh and appended after the three scalar children, giving
            ' mixer/behaviour/<flag>, the same paths LoadSettingsFromXML reads back.
            Dim behaviour = New XElement("behaviour")
            behaviour.Add(Me.Mixer.Behaviour.RestorePreviewOnFaderClose.ToXElement("restorePreviewOnFaderClose"))
            behaviour.Add(Me.Mixer.Behaviour.RecuePlayersOnButtonPress.ToXElement("recuePlayersOnButtonPress"))
            behaviour.Add(Me.Mixer.Behaviour.RecuePreviewPlayersOnButtonPress.ToXElement("recuePreviewPlayersOnButtonPress"))
            behaviour.Add(Me.Mixer.Behaviour.ForceUseFaderStart.ToXElement("forceUseFaderStart"))
            behaviour.Add(Me.Mixer.Behaviour.IgnoreMixerEventsInAutoFade.ToXElement("ignoreMixerEventsInAutoFade"))
            root.Add(behaviour)
        End With

        With Me.SmartInfo
            Dim root As XElement = GetOrCreateElement(xml, "smartInfo")
            ' smartInfo is rebuilt the same way. Child order does not matter because loading looks
            ' each value up by its path.
            root.RemoveAll()
            root.Add(.DownloadItemInformation.ToXElement("downloadItemInformation"))
            root.Add(.AlwaysLoadInformation.ToXElement("alwaysLoadInformation"))
        End With
        Return True
    End Function

    ''' <summary>
    ''' An empty profile name returns False before the base loader runs. Values are read from this
    ''' profile's key under HKEY_LOCAL_MACHINE.
    ''' </summary>
    Public Overrides Function LoadLegacyProfile(profile As String) As Boolean
        If profile = "" Then Return False
        Dim regprofile As String = "SOFTWARE\PrinoVik\Myriad v3\Profiles\" & profile
        MyBase.LoadLegacyProfile(profile)

        With Me.Mixer
            ' Mixer interface settings
            Dim iMixer As Integer = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, regprofile & "\MixerInterface", "Type", 0)
            ' Any stored Type other than 1 becomes None. For example, Type 16 (DHD in this enum)
            ' loads as None, so SRM is the only mixer type a legacy profile can select.
            If iMixer = MixerTypeEnum.SRM Then
                .MixerType = MixerTypeEnum.SRM    ' Only one now allowd!
            Else
                .MixerType = MixerTypeEnum.None
            End If

            ' The behaviour flags are read only for SRM. With None they keep whatever values they
            ' already had. Any nonzero DWORD means True, and the defaults 1, 0, 1 match the XML
            ' defaults True, False, True.
            Select Case .MixerType
                Case MixerTypeEnum.SRM
                    'Init Mixer Interface Variables
                    .Behaviour.RestorePreviewOnFaderClose = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, regprofile & "\MixerInterface", "RestorePreviewOnFaderClose", 1) <> 0
                    .Behaviour.RecuePlayersOnButtonPress = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, regprofile & "\MixerInterface", "RecueOnButton", 0) <> 0
                    .Behaviour.RecuePreviewPlayersOnButtonPress = BRRegistry.ReadDWord(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, regprofile & "\MixerInterface", "RecuePreviewOnButton ", 1) <> 0
            End Select
        End With

        Return True
    End Function

    ''' <summary>
    ''' The numeric values are not sequential and do not follow the EnumOrder numbers; for example,
    ''' DHD is 16 with Order 10. Do not renumber them, because the legacy loader compares the stored
    ''' integer with SRM = 1.
    ''' </summary>
    Public Enum MixerTypeEnum
        None = 0
        <Description("GaldeLio SRM v1/v2")> <EnumFunctions.EnumOrder(Order:=0)> SRM = 1
        <Description("AEQ Capitol/ForumIP")> <EnumFunctions.EnumOrder(Order:=5)> AEQ = 11
        <Description("Calrec Console")> <EnumFunctions.EnumOrder(Order:=8)> Calrec = 36
        <Description("DHD Console")> <EnumFunctions.EnumOrder(Order:=10)> DHD = 16
        <Description("Wheatstone")> <EnumFunctions.EnumOrder(Order:=40)> Wheatstone = 18
        <Description("D&R Airlite/Webstation")> <EnumFunctions.EnumOrder(Order:=20)> DR = 21
        <Description("D&R Airence")> <EnumFunctions.EnumOrder(Order:=25)> DRAirence = 25 'MYRIAD-2937: D&R Airence connectivity using SIPI 
        <Description("D&R Auron")> <EnumFunctions.EnumOrder(Order:=30)> DRAuron = 28   'MYRIAD-2938: Ember+ connectivity
        <Description("Axia Livewire Driver")> <EnumFunctions.EnumOrder(Order:=6)> Axia = 31   'MYRIAD-2655: This define the Axia AES67 interface for a .Net microservice located in AES67Srv project  
    End Enum

    ''' <summary>
    ''' Kept for serialization. The Obsolete attribute makes direct calls produce a compiler
    ''' warning.
    ''' </summary>
    <Obsolete("This is here For serialization, use the New overload With softwareType instead")>
    Public Sub New()
        MyBase.new
    End Sub
    Public Sub New(softwareType As MyriadDatabaseCore6.LocationInfo.SoftwareTypeEnum)
        MyBase.new(softwareType)
    End Sub

    ''' <summary>
    ''' Assigned once at construction and never replaced, so PropertyChanged handlers attached to it
    ''' stay attached across reloads.
    ''' </summary>
    Public ReadOnly Property Mixer As MixerSettings = New MixerSettings

    Public Class MixerSettings
        Implements INotifyPropertyChanged
        ''' <summary>
        ''' Connection and Settings are plain auto-properties, so changing them raises no event.
        ''' Only MixerType notifies.
        ''' </summary>
        Event PropertyChanged(ByVal o As Object, ByVal obj As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Private _MixerType As MixerTypeEnum = MixerTypeEnum.None
        Public Property MixerType As MixerTypeEnum
            Get
                Return _MixerType
            End Get
            Set(value As MixerTypeEnum)
                ' The equality check skips notification when nothing changed, so reloading
                ' identical XML raises no events.
                If Not _MixerType.Equals(value) Then
                    _MixerType = value
                    NotifyPropertyChanged("MixerType")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Read-only, so loaders set the flags on this existing object rather than assigning a new
        ''' one.
        ''' </summary>
        Public ReadOnly Property Behaviour As New MyriadPlayoutCore6.MixerInterface.BehaviourSettings

        Public Property Connection As String = ""
        Public Property Settings As String = ""

    End Class

    Public Class SmartInfoSettings
        Implements INotifyPropertyChanged
        Event PropertyChanged(ByVal o As Object, ByVal obj As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Defaults to True, the same default LoadSettingsFromXML uses when reading
        ''' downloadItemInformation.
        ''' </summary>
        Private _DownloadItemInformation As Boolean = True
        Public Property DownloadItemInformation As Boolean
            Get
                Return _DownloadItemInformation
            End Get
            Set(value As Boolean)
                If Not _DownloadItemInformation.Equals(value) Then
                    _DownloadItemInformation = value
                    NotifyPropertyChanged("DownloadItemInformation")
                End If
            End Set
        End Property

        Private _AlwaysLoadInformation As Boolean = False
        Public Property AlwaysLoadInformation As Boolean
            Get
                Return _AlwaysLoadInformation
            End Get
            Set(value As Boolean)
                If Not _AlwaysLoadInformation.Equals(value) Then
                    _AlwaysLoadInformation = value
                    NotifyPropertyChanged("AlwaysLoadInformation")
                End If
            End Set
        End Property
    End Class
    Public ReadOnly Property SmartInfo As SmartInfoSettings = New SmartInfoSettings


    ''' <summary>
    ''' Dictionary.Add throws if a key already exists, so these keys must not clash with any the
    ''' base method adds. Boolean values are implicitly converted to the strings "True" or "False".
    ''' </summary>
    Public Overrides Sub FillMetricsStatistics(props As Dictionary(Of String, String))
        MyBase.FillMetricsStatistics(props)

        'Mixer
        With Me.Mixer
            props.Add("mixer.mixerType", .MixerType.ToString)
            props.Add("mixer.RecuePlayersOnButtonPress", .Behaviour.RecuePlayersOnButtonPress)
            props.Add("mixer.RecuePreviewPlayersOnButtonPress", .Behaviour.RecuePreviewPlayersOnButtonPress)
            props.Add("mixer.RestorePreviewOnFaderClose", .Behaviour.RestorePreviewOnFaderClose)
            props.Add("mixer.ForceUseFaderStart", .Behaviour.ForceUseFaderStart)
        End With

        'SmartInfo
        With Me.SmartInfo
            props.Add("smartInfo.DownloadItemInformation", .DownloadItemInformation)
            props.Add("smartInfo.AlwaysLoadInformation", .AlwaysLoadInformation)
        End With
    End Sub
End Class
