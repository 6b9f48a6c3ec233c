' Backs a smart display tile that shows a station's text and/or image from an XML layout, and can
' refresh its text from a web source. SetXml reads the layout into change-notifying properties and
' GetXml writes the same element names back, with the nested ComponentPosition handling the
' position block of the text and image parts. Choosing a station (StationId, optionally pinned by
' LockToStationId) looks up station info through MyriadDatabase, which feeds the placeholders in
' TextValue and the station logo used by LoadImage. Relative image paths resolve against the base
' path passed to SetXml. MyriadDatabase should be assigned before StartUp, and StartAutoUpdate
' runs a timer that fetches TextSourceUrl through UpdateDisplayAsync, which a one-slot semaphore
' keeps to one fetch at a time.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Hardware
Imports Newtonsoft.Json.Linq
Imports System.Timers
Imports System.Threading

Public Class SmartDisplayViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged for one name; several setters call it more than once so that bindings
    ''' to derived read-only properties (FullImageLocationOn, HasImage, TextValue) refresh too.
    ''' </summary>
    Private Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    ''' <summary>
    ''' Directory that relative image paths are combined with in FullImageLocation,
    ''' FullImageLocationOn and FullImageLocationOff; only SetXml assigns it.
    ''' </summary>
    Private _LayoutBasePath As String

    ''' <summary>
    ''' Loads every layout setting from the smartDisplaySettings element, passing a fallback value
    ''' for each read; returns False only when the element is missing, and True otherwise, even if
    ''' some values failed to parse and were reported.
    ''' </summary>
    Public Function SetXml(x As XElement, layoutBasePath As String) As Boolean
        ' Stored before the null check and before ImageLocation is set below, because the
        ' ImageLocation setter calls LoadImage, which resolves relative paths against this base
        ' path.
        _LayoutBasePath = layoutBasePath
        If x Is Nothing Then Return False

        ' Read first because its setter pushes a non-negative value into StationId, which loads
        ' station info and the image before the text and image settings are applied.
        Me.LockToStationId = ReadSettingFromXml(x, "lockToStationId", -1)

        Dim e As XElement
        ' A missing element clears the colour to Nothing; an unparseable one is reported and
        ' leaves the previous value in place. The On and Off colours below follow the same rule.
        e = x.Elements(XName.Get("backgroundColor")).FirstOrDefault
        If e Is Nothing Then
            Me.BackgroundColor = Nothing
        Else
            Try
                Me.BackgroundColor = ColorConverter.ConvertFromString(e.Value)
            Catch ex As Exception
                ReportError(My.Resources.PlayoutStringResources.ReadingBackgroundcolorFromLayoutFileIntoSmartdisplayviewText, ex, False)
            End Try

        End If


        e = x.Elements(XName.Get("backgroundColorOn")).FirstOrDefault
        If e Is Nothing Then
            Me.BackgroundColorOn = Nothing
        Else
            Try
                Me.BackgroundColorOn = ColorConverter.ConvertFromString(e.Value)
            Catch ex As Exception
                ReportError(My.Resources.PlayoutStringResources.ReadingBackgroundcoloronSettingFromLayoutFileIntoSmartdisplayviewText, ex, False)
            End Try

        End If

        e = x.Elements(XName.Get("backgroundColorOff")).FirstOrDefault
        If e Is Nothing Then
            Me.BackgroundColorOff = Nothing
        Else
            Try
                Me.BackgroundColorOff = ColorConverter.ConvertFromString(e.Value)
            Catch ex As Exception
                ReportError(My.Resources.PlayoutStringResources.ReadingBackgroundcoloroffSettingFromLayoutFileIntoSmartdisplayviewText, ex, False)
            End Try

        End If


        ' Chooses whether the tile is filled by the image or by the text; the fallback is Image.
        Me.FillWith = ReadSettingFromXml(x, "fillWith", SmartDisplayViewModel.FillWithEnum.Image)

        ' The margin is kept as text so ThicknessConverter can accept one, two or four
        ' comma-separated values; for example "5" gives 5 on every side and "5,10" gives 5 left
        ' and right, 10 top and bottom.
        Dim s As String = ReadSettingFromXml(x, "margin", "5")
        ' An empty string skips the conversion and keeps the current Margin; a bad string is
        ' reported and also keeps it.
        If s > "" Then
            Try
                Dim threadConverter As New ThicknessConverter
                Me.Margin = threadConverter.ConvertFromInvariantString(s)
            Catch ex As Exception
                ReportError(
                    String.Format(My.Resources.GeneralResources.ReadingMarginStringText, s),
                    ex, False)
            End Try
        End If

        ' The interval is stored in seconds; StartAutoUpdate turns it into milliseconds for the
        ' timer.
        Me.AutoUpdate = ReadSettingFromXml(x, "autoUpdate", False)
        Me.AutoUpdateSeconds = ReadSettingFromXml(x, "autoUpdateSeconds", 30.0F)

        Dim t As String = ReadSettingFromXml(x, "hardwareLineAddress", "")
        If t > "" Then
            Me.HardwareLineAddress.AddressString = t
        Else
            Me.HardwareLineAddress.DeviceConnectionIndex = 0
            Me.HardwareLineAddress.LineIndex = 0
        End If

        ' With no text element the tile falls back to showing the station name and clears the
        ' On/Off texts; the fallback inside the element is an empty string, so a text element
        ' without a value child shows nothing.
        e = x.Elements(XName.Get("text")).FirstOrDefault
        If e Is Nothing Then
            Me.TextValue = "{StationName}"
            Me.TextValueOn = ""
            Me.TextValueOff = ""
        Else
            ' Passes the position child, which may be Nothing; ComponentPosition.SetXml then
            ' returns False and the position keeps its current values.
            Me.TextPosition.SetXml(e.Elements(XName.Get("position")).FirstOrDefault)
            ' All three text colours fall back to the Telerik Office2019 main foreground colour,
            ' the same value the fields start with.
            Me.TextColor = ReadSettingFromXml(e, "textColor", Telerik.Windows.Controls.Office2019Palette.Palette.MainForegroundColor)
            Me.TextColorOn = ReadSettingFromXml(e, "textColorOn", Telerik.Windows.Controls.Office2019Palette.Palette.MainForegroundColor)
            Me.TextColorOff = ReadSettingFromXml(e, "textColorOff", Telerik.Windows.Controls.Office2019Palette.Palette.MainForegroundColor)

            ' Font family and weight are converted from their stored names; a failed conversion is
            ' ignored and keeps the previous font, so no error is reported for them.
            Me.TextFontSize = ReadSettingFromXml(e, "fontSize", 12)
            Try
                Dim fontFamilyConverter As New System.Windows.Media.FontFamilyConverter()
                Me.TextFontFamily = fontFamilyConverter.ConvertFromString(ReadSettingFromXml(e, "fontFamily", "Segoe UI"))
            Catch ex As Exception
            End Try

            Try
                Dim fontWeightConverter As New System.Windows.FontWeightConverter()
                Me.TextFontWeight = fontWeightConverter.ConvertFromString(ReadSettingFromXml(e, "fontWeight", "Normal"))
            Catch ex As Exception
            End Try

            ' Rotation is a plain angle value and alignment an enum, both written back by GetXml
            ' under the same names.
            Me.TextRotationAngle = ReadSettingFromXml(e, "rotationAngle", 0.0)
            Me.TextAlignment = ReadSettingFromXml(e, "textAlignment", TextAlignment.Center)

            ' The raw value may contain placeholders such as {StationName}; they are substituted
            ' only when TextValue is read.
            Me.TextValue = ReadSettingFromXml(e, "value", "")
            Me.TextValueOn = ReadSettingFromXml(e, "valueOn", "")
            Me.TextValueOff = ReadSettingFromXml(e, "valueOff", "")

            ' The source URL, its credentials, the value path and the numeric format drive
            ' UpdateDisplayAsync; the On/Off URLs are only stored and saved here.
            Me.TextSourceUrl = ReadSettingFromXml(e, "sourceUrl", "")
            Me.TextSourceUrlOn = ReadSettingFromXml(e, "sourceUrlOn", "")
            Me.TextSourceUrlOff = ReadSettingFromXml(e, "sourceUrlOff", "")
            Me.TextSourceUrlUseBasicAuth = ReadSettingFromXml(e, "sourceUrlUseBasicAuth", False)
            Me.TextSourceUrlUsername = ReadSettingFromXml(e, "sourceUrlUsername", "")
            Me.TextSourceUrlPassword = ReadSettingFromXml(e, "sourceUrlPassword", "")
            Me.TextSourceValuePath = ReadSettingFromXml(e, "sourceValuePath", "")
            Me.TextSourceValueNumericDisplayFormat = ReadSettingFromXml(e, "sourceValueNumericDisplayFormat", "")
        End If


        ' With no image element the tile shows the station logo; inside the element the location
        ' falls back to an empty string, which LoadImage treats as no image.
        e = x.Elements(XName.Get("image")).FirstOrDefault
        If e Is Nothing Then
            Me.ImageLocation = "{StationLogo}"
            Me.ImageLocationOff = ""
            Me.ImageLocationOn = ""
        Else
            ' Same rule as the text position: a missing position child leaves the image position
            ' unchanged.
            Me.ImagePosition.SetXml(e.Elements(XName.Get("position")).FirstOrDefault)
            Me.ImageLocation = ReadSettingFromXml(e, "location", "")
            Me.ImageLocationOn = ReadSettingFromXml(e, "locationOn", "")
            Me.ImageLocationOff = ReadSettingFromXml(e, "locationOff", "")

            ' The border colour is read only when its element exists, so a layout without it
            ' yields Nothing rather than a default colour.
            If e.Elements(XName.Get("borderColor")).FirstOrDefault Is Nothing Then
                Me.ImageBorderColor = Nothing
            Else
                Me.ImageBorderColor = ReadSettingFromXml(Of Color)(e, "borderColor", Nothing)
            End If


            ' The border thickness uses the same converter rules as the margin, with a fallback of
            ' "2".
            Dim thicknessText As String = ReadSettingFromXml(e, "borderThickness", "2")
            If thicknessText > "" Then
                Try
                    Dim threadConverter As New ThicknessConverter
                    Me.ImageBorderThickness = threadConverter.ConvertFromInvariantString(thicknessText)
                Catch ex As Exception
                    ReportError(
                    String.Format(My.Resources.GeneralResources.ReadingImageBorderThicknessStringText, thicknessText),
                    ex, False)
                End Try
            End If


            ' Reuses e for the image's own backgroundColor child, so every other image setting
            ' must be read from the image element before this reassignment.
            e = e.Elements(XName.Get("backgroundColor")).FirstOrDefault
            If e Is Nothing Then
                Me.ImageBackgroundColor = Nothing
            Else
                Try
                    Me.ImageBackgroundColor = ColorConverter.ConvertFromString(e.Value)
                Catch ex As Exception
                    ReportError(My.Resources.DatabaseResources.ReadingBackgroundColourForImageFromLayoutFileIntoSmartDisplayViewText, ex, False)
                End Try
            End If


        End If

        ' Reaching here means the element was present, whatever individual values were reported as
        ' unreadable.
        Return True
    End Function

    ''' <summary>
    ''' Builds the smartDisplaySettings element using the same names SetXml reads, so a saved layout
    ''' loads back into the same settings.
    ''' </summary>
    Public Function GetXml() As XElement
        Dim x As New XElement(XName.Get("smartDisplaySettings"))

        ' Backing fields are written directly, so the placeholder-expanded TextValue never leaks
        ' into the saved layout; only the raw text is stored.
        x.Add(XmlFn.ToXElement(Me.LockToStationId, XName.Get("lockToStationId")))

        ' Nullable colours that are Nothing add Nothing, which LINQ to XML ignores, so the element
        ' is omitted and SetXml reads it back as Nothing.
        x.Add(If(Me._BackgroundColor Is Nothing, Nothing, XmlFn.ToXElement(Me._BackgroundColor.Value, XName.Get("backgroundColor"))))
        x.Add(If(Me._BackgroundColorOn Is Nothing, Nothing, XmlFn.ToXElement(Me._BackgroundColorOn.Value, XName.Get("backgroundColorOn"))))
        x.Add(If(Me._BackgroundColorOff Is Nothing, Nothing, XmlFn.ToXElement(Me._BackgroundColorOff.Value, XName.Get("backgroundColorOff"))))
        x.Add(XmlFn.ToXElement(Me._FillWith, XName.Get("fillWith")))
        ' Thickness is saved as text and re-parsed by ThicknessConverter in SetXml.
        x.Add(XmlFn.ToXElement(Me._Margin.ToString(), XName.Get("margin")))


        x.Add(XmlFn.ToXElement(Me._AutoUpdate, XName.Get("autoUpdate")))
        x.Add(XmlFn.ToXElement(Me._AutoUpdateSeconds, XName.Get("autoUpdateSeconds")))
        x.Add(XmlFn.ToXElement(Me.HardwareLineAddress.AddressString, XName.Get("hardwareLineAddress")))

        Dim xtext As XElement = New XElement(XName.Get("text"))
        ' Text colours are always written, unlike the optional background colours, because they
        ' are non-nullable.
        xtext.Add(XmlFn.ToXElement(Me._TextColor, XName.Get("textColor")))
        xtext.Add(XmlFn.ToXElement(Me._TextColorOn, XName.Get("textColorOn")))
        xtext.Add(XmlFn.ToXElement(Me._TextColorOff, XName.Get("textColorOff")))

        ' The position block nests under text, matching where SetXml looks for it.
        xtext.Add(Me.TextPosition.GetXml)
        ' Free-text values, URLs and credentials go into CDATA sections so characters such as
        ' ampersands or angle brackets survive the round trip.
        xtext.Add(XmlFn.ToXElementCData(Me._TextValue, XName.Get("value")))
        xtext.Add(XmlFn.ToXElementCData(Me._TextValueOn, XName.Get("valueOn")))
        xtext.Add(XmlFn.ToXElementCData(Me._TextValueOff, XName.Get("valueOff")))
        xtext.Add(XmlFn.ToXElementCData(Me._TextSourceUrl, XName.Get("sourceUrl")))
        xtext.Add(XmlFn.ToXElementCData(Me._TextSourceUrlOn, XName.Get("sourceUrlOn")))
        xtext.Add(XmlFn.ToXElementCData(Me._TextSourceUrlOff, XName.Get("sourceUrlOff")))
        xtext.Add(XmlFn.ToXElement(Me._TextSourceUrlUseBasicAuth, XName.Get("sourceUrlUseBasicAuth")))
        xtext.Add(XmlFn.ToXElementCData(Me._TextSourceUrlUsername, XName.Get("sourceUrlUsername")))
        xtext.Add(XmlFn.ToXElementCData(Me._TextSourceUrlPassword, XName.Get("sourceUrlPassword")))
        xtext.Add(XmlFn.ToXElementCData(Me._TextSourceValuePath, XName.Get("sourceValuePath")))
        xtext.Add(XmlFn.ToXElementCData(Me._TextSourceValueNumericDisplayFormat, XName.Get("sourceValueNumericDisplayFormat")))
        xtext.Add(XmlFn.ToXElement(Me._TextFontSize, XName.Get("fontSize")))
        ' The font family is saved by its Source name, which FontFamilyConverter accepts on load.
        xtext.Add(XmlFn.ToXElement(Me._TextFontFamily.Source, XName.Get("fontFamily")))
        xtext.Add(XmlFn.ToXElement(Me._TextFontWeight.ToString, XName.Get("fontWeight")))
        xtext.Add(XmlFn.ToXElement(Me.TextRotationAngle, XName.Get("rotationAngle")))
        xtext.Add(XmlFn.ToXElement(Me._TextAlignment, XName.Get("textAlignment")))
        x.Add(xtext)

        Dim xim As New XElement(XName.Get("image"))
        xim.Add(Me.ImagePosition.GetXml)
        xim.Add(XmlFn.ToXElementCData(Me._ImageLocation, XName.Get("location")))
        xim.Add(XmlFn.ToXElementCData(Me._ImageLocationOn, XName.Get("locationOn")))
        xim.Add(XmlFn.ToXElementCData(Me._ImageLocationOff, XName.Get("locationOff")))
        ' The border and background colours are omitted when Nothing, for the same reason as the
        ' tile background colours.
        xim.Add(If(Me._ImageBorderColor Is Nothing, Nothing, XmlFn.ToXElement(Me._ImageBorderColor.Value, XName.Get("borderColor"))))
        xim.Add(If(Me._ImageBackgroundColor Is Nothing, Nothing, XmlFn.ToXElement(Me._ImageBackgroundColor.Value, XName.Get("backgroundColor"))))
        xim.Add(XmlFn.ToXElement(Me._ImageBorderThickness.ToString(), XName.Get("borderThickness")))
        x.Add(xim)

        Return x
    End Function

    ''' <summary>
    ''' Source of station info; assigning it raises a notification but does not reload the station,
    ''' which happens in StationId's setter or StartUp.
    ''' </summary>
    Private _MyriadDatabase As MyriadDatabase
    Public Property MyriadDatabase As MyriadDatabase
        Get
            Return Me._MyriadDatabase
        End Get
        Set(value As MyriadDatabase)
            ' When the current value is Nothing the notification fires even if value is also
            ' Nothing.
            If Me._MyriadDatabase Is Nothing OrElse Not Me._MyriadDatabase.Equals(value) Then
                Me._MyriadDatabase = value
                NotifyPropertyChanged("MyriadDatabase")
            End If
        End Set
    End Property

    ''' <summary>
    ''' -1 means not locked; any value of 0 or more pins the tile to that station.
    ''' </summary>
    Private _LockToStationId As Integer = -1
    <ViewTileLayoutSetting>
    Public Property LockToStationId As Integer
        Get
            Return Me._LockToStationId
        End Get
        Set(value As Integer)
            ' Only a changed value is stored; a non-negative lock is forwarded to StationId so
            ' station info and image follow at once. Setting it back to -1 leaves _StationId at
            ' the locked station.
            If Not Me._LockToStationId.Equals(value) Then
                Me._LockToStationId = value

                If Me._LockToStationId >= 0 Then
                    Me.StationId = Me._LockToStationId
                End If

                NotifyPropertyChanged("LockToStationId")
            End If
        End Set
    End Property

    Private _StationId As Integer = -1
    ''' <summary>
    ''' Current station shown; the getter reports the lock whenever one is set, regardless of what
    ''' was last assigned.
    ''' </summary>
    Public Property StationId As Integer
        Get
            If Me._LockToStationId < 0 Then
                Return Me._StationId
            Else
                Return Me._LockToStationId
            End If
        End Get
        Set(value As Integer)

            ' With a database present a lock overrides any incoming value, so assigning 7 while
            ' locked to 3 stores 3; without a database the value is stored as given, though the
            ' getter still reports the lock.
            If Me.MyriadDatabase IsNot Nothing AndAlso Me._LockToStationId >= 0 Then
                value = Me._LockToStationId
            End If

            If Not Me._StationId.Equals(value) Then
                Me._StationId = value

                ' Station info and the view model are refreshed together because FullImageLocation
                ' reads the logo from the view model and TextValue reads names from StationInfo.
                Dim viewModel = If(Me._MyriadDatabase Is Nothing, Nothing, Me._MyriadDatabase.GetStationInfoViewModel(Me._StationId))
                Me._StationInfoVm = viewModel

                Me.StationInfo = If(viewModel Is Nothing, Nothing, viewModel.Model)

                ' The image is reloaded after the view model changes so a {StationLogo} location
                ' picks up the new station's logo.
                LoadImage()


                ' TextValue is notified as well because its placeholders expand from the station
                ' just loaded.
                NotifyPropertyChanged("StationId")
                NotifyPropertyChanged("TextValue")

            End If
        End Set
    End Property

    Private _StationInfo As StationInfo
    ''' <summary>
    ''' Model of the current station, set from the station info view model; TextValue reads its name
    ''' and tagline.
    ''' </summary>
    Public Property StationInfo As StationInfo
        Get
            Return Me._StationInfo
        End Get
        Set(value As StationInfo)
            If Me._StationInfo Is Nothing OrElse Not Me._StationInfo.Equals(value) Then
                Me._StationInfo = value
                NotifyPropertyChanged("StationInfo")
            End If
        End Set
    End Property

    Private _AttributesStationId As Integer
    Public Property AttributesStationId As Integer
        Get
            Return Me._AttributesStationId
        End Get
        Set(value As Integer)
            If Not Me._AttributesStationId.Equals(value) Then
                Me._AttributesStationId = value
                NotifyPropertyChanged("AttributesStationId")
            End If
        End Set
    End Property


    ''' <summary>
    ''' View model for the current station; FullImageLocation asks it whether a logo exists and
    ''' where its file is.
    ''' </summary>
    Private _StationInfoVm As StationInfoViewModel

    Private _BackgroundColor As Color? = Nothing
    <ViewTileLayoutSetting>
    Public Property BackgroundColor As Color?
        Get
            Return Me._BackgroundColor
        End Get
        Set(value As Color?)
            ' Nullable comparison, so a change between Nothing and a colour counts as a change.
            If Not Me._BackgroundColor.Equals(value) Then
                Me._BackgroundColor = value
                NotifyPropertyChanged("BackgroundColor")
            End If
        End Set
    End Property

    Private _TextColor As Color = Telerik.Windows.Controls.Office2019Palette.Palette.MainForegroundColor
    <ViewTileLayoutSetting>
    Public Property TextColor As Color
        Get
            Return Me._TextColor
        End Get
        Set(value As Color)
            If Not Me._TextColor.Equals(value) Then
                Me._TextColor = value
                NotifyPropertyChanged("TextColor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Image fills the tile with the picture, Text with the text; SetXml and GetXml store the enum
    ''' member.
    ''' </summary>
    Public Enum FillWithEnum
        Image
        Text
    End Enum

    Private _FillWith As FillWithEnum = FillWithEnum.Image
    <ViewTileLayoutSetting>
    Public Property FillWith As FillWithEnum
        Get
            Return Me._FillWith
        End Get
        Set(value As FillWithEnum)
            If Not Me._FillWith.Equals(value) Then
                Me._FillWith = value
                NotifyPropertyChanged("FillWith")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at 5 on every side, matching the "5" fallback used by SetXml.
    ''' </summary>
    Private _Margin As Thickness = New Thickness(5)
    <ViewTileLayoutSetting>
    Public Property Margin As Thickness
        Get
            Return Me._Margin
        End Get
        Set(value As Thickness)
            If Not Me._Margin.Equals(value) Then
                Me._Margin = value
                NotifyPropertyChanged("Margin")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Position settings for one part of the tile (text or image): docking edge, margin, padding
    ''' and alignment, each notifying on change and saved as a position element.
    ''' </summary>
    Public Class ComponentPosition
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub


        Private _VerticalAlignment As VerticalAlignment = VerticalAlignment.Center
        <ViewTileLayoutSetting>
        Public Property VerticalAlignment As VerticalAlignment
            Get
                Return Me._VerticalAlignment
            End Get
            Set(value As VerticalAlignment)
                If Not Me._VerticalAlignment.Equals(value) Then
                    Me._VerticalAlignment = value
                    NotifyPropertyChanged("VerticalAlignment")
                End If
            End Set
        End Property

        Private _HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Center
        <ViewTileLayoutSetting>
        Public Property HorizontalAlignment As HorizontalAlignment
            Get
                Return Me._HorizontalAlignment
            End Get
            Set(value As HorizontalAlignment)
                If Not Me._HorizontalAlignment.Equals(value) Then
                    Me._HorizontalAlignment = value
                    NotifyPropertyChanged("HorizontalAlignment")
                End If
            End Set
        End Property

        Private _Edge As Dock = Dock.Left
        <ViewTileLayoutSetting>
        Public Property Edge As Dock
            Get
                Return Me._Edge
            End Get
            Set(value As Dock)
                If Not Me._Edge.Equals(value) Then
                    Me._Edge = value
                    NotifyPropertyChanged("Edge")
                End If
            End Set
        End Property

        Private _Margin As Thickness
        <ViewTileLayoutSetting>
        Public Property Margin As Thickness
            Get
                Return Me._Margin
            End Get
            Set(value As Thickness)
                If Not Me._Margin.Equals(value) Then
                    Me._Margin = value
                    NotifyPropertyChanged("Margin")
                End If
            End Set
        End Property

        Private _Padding As Thickness
        <ViewTileLayoutSetting>
        Public Property Padding As Thickness
            Get
                Return Me._Padding
            End Get
            Set(value As Thickness)
                If Not Me._Padding.Equals(value) Then
                    Me._Padding = value
                    NotifyPropertyChanged("Padding")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads a position element; Nothing returns False and changes nothing, otherwise every
        ''' field is replaced from the element or its fallback.
        ''' </summary>
        Public Function SetXml(x As XElement) As Boolean
            If x Is Nothing Then Return False

            Me.Edge = ReadSettingFromXml(x, "edge", Dock.Left)
            ' Margin and padding are stored as single numbers and expanded to uniform thicknesses,
            ' e.g. 4 becomes 4 on all four sides.
            Dim m As Double = ReadSettingFromXml(x, "margin", 0.0)
            Me.Margin = New Thickness(m)
            Dim p As Double = ReadSettingFromXml(x, "padding", 0.0)
            Me.Padding = New Thickness(p)
            Me.VerticalAlignment = ReadSettingFromXml(x, "verticalAlignment", VerticalAlignment.Center)
            Me.HorizontalAlignment = ReadSettingFromXml(x, "horizontalAlignment", HorizontalAlignment.Center)

            Return True
        End Function

        ''' <summary>
        ''' Writes the position element read by SetXml; the saved margin and padding are only the
        ''' Left side.
        ''' </summary>
        Public Function GetXml() As XElement
            Dim x As New XElement(XName.Get("position"))
            x.Add(XmlFn.ToXElement(Me._Edge, XName.Get("edge")))
            ' Because only Left is saved, a margin of 4,8,4,8 is saved as 4 and reloads as 4 on
            ' every side.
            x.Add(XmlFn.ToXElement(Me._Margin.Left, XName.Get("margin")))
            x.Add(XmlFn.ToXElement(Me._Padding.Left, XName.Get("padding")))
            x.Add(XmlFn.ToXElement(Me._VerticalAlignment, XName.Get("verticalAlignment")))
            x.Add(XmlFn.ToXElement(Me._HorizontalAlignment, XName.Get("horizontalAlignment")))

            Return x
        End Function

        ''' <summary>
        ''' Returns fixed text whatever the settings are.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return "Position"
        End Function

    End Class

    ''' <summary>
    ''' Created with the object and never replaced, so bindings to its properties stay valid after
    ''' SetXml.
    ''' </summary>
    <ViewTileLayoutSetting>
    <Display(Name:="Text Position", Description:="Altering this Position controls how the text is positioned relative to any image")>
    Public ReadOnly Property TextPosition As New ComponentPosition

    ''' <summary>
    ''' Raw template text; the getter expands placeholders, while GetXml saves this field
    ''' unexpanded.
    ''' </summary>
    Private _TextValue As String = "{StationName}"
    <ViewTileLayoutSetting>
    Public Property TextValue As String
        Get
            ' Substitution is case-insensitive through CompareMethod.Text; for example
            ' "{stationname} - {StationTagline}" with name "Station A" and tagline "Hits" reads as
            ' "Station A - Hits".
            Dim s As String = Me._TextValue
            If s > "" Then
                s = Replace(s, "{StationName}", Me._StationInfo?.StationName, , , CompareMethod.Text)
                s = Replace(s, "{StationTagline}", Me._StationInfo?.Tagline, , , CompareMethod.Text)
            End If
            Return s
        End Get
        Set(value As String)
            ' The setter compares against the raw template, not the expanded text, so writing back
            ' an expanded value counts as a change.
            If Me._TextValue Is Nothing OrElse Not Me._TextValue.Equals(value) Then
                Me._TextValue = value
                NotifyPropertyChanged("TextValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the message of the last fetch or formatting error from UpdateDisplayAsync; each update
    ''' clears it first.
    ''' </summary>
    Private _TextValueToolTip As String
    <ViewTileLayoutSetting>
    Public Property TextValueToolTip As String
        Get
            Return Me._TextValueToolTip
        End Get
        Set(value As String)
            If Me._TextValueToolTip Is Nothing OrElse Not Me._TextValueToolTip.Equals(value) Then
                Me._TextValueToolTip = value
                NotifyPropertyChanged("TextValueToolTip")
            End If
        End Set
    End Property

    ''' <summary>
    ''' URL fetched by UpdateDisplayAsync; empty or whitespace disables fetching.
    ''' </summary>
    Private _TextSourceUrl As String
    <ViewTileLayoutSetting>
    Public Property TextSourceUrl As String
        Get
            Return Me._TextSourceUrl
        End Get
        Set(value As String)
            If Me._TextSourceUrl Is Nothing OrElse Not Me._TextSourceUrl.Equals(value) Then
                Me._TextSourceUrl = value
                NotifyPropertyChanged("TextSourceUrl")
            End If
        End Set
    End Property

    Private _TextSourceUrlOn As String
    <ViewTileLayoutSetting>
    Public Property TextSourceUrlOn As String
        Get
            Return Me._TextSourceUrlOn
        End Get
        Set(value As String)
            If Me._TextSourceUrlOn Is Nothing OrElse Not Me._TextSourceUrlOn.Equals(value) Then
                Me._TextSourceUrlOn = value
                NotifyPropertyChanged("TextSourceUrlOn")
            End If
        End Set
    End Property

    Private _TextSourceUrlOff As String
    <ViewTileLayoutSetting>
    Public Property TextSourceUrlOff As String
        Get
            Return Me._TextSourceUrlOff
        End Get
        Set(value As String)
            If Me._TextSourceUrlOff Is Nothing OrElse Not Me._TextSourceUrlOff.Equals(value) Then
                Me._TextSourceUrlOff = value
                NotifyPropertyChanged("TextSourceUrlOff")
            End If
        End Set
    End Property

    ''' <summary>
    ''' "json:" followed by a JSONPath selects one value from a JSON response; any other non-empty
    ''' path leaves the text unchanged after a fetch.
    ''' </summary>
    Private _TextSourceValuePath As String
    <ViewTileLayoutSetting>
    Public Property TextSourceValuePath As String
        Get
            Return Me._TextSourceValuePath
        End Get
        Set(value As String)
            If Me._TextSourceValuePath Is Nothing OrElse Not Me._TextSourceValuePath.Equals(value) Then
                Me._TextSourceValuePath = value
                NotifyPropertyChanged("TextSourceValuePath")
            End If
        End Set
    End Property

    ''' <summary>
    ''' .NET numeric format string applied when the selected JSON value is converted to a Double;
    ''' empty shows the value as text.
    ''' </summary>
    Private _TextSourceValueNumericDisplayFormat As String
    <ViewTileLayoutSetting>
    Public Property TextSourceValueNumericDisplayFormat As String
        Get
            Return Me._TextSourceValueNumericDisplayFormat
        End Get
        Set(value As String)
            If Me._TextSourceValueNumericDisplayFormat Is Nothing OrElse Not Me._TextSourceValueNumericDisplayFormat.Equals(value) Then
                Me._TextSourceValueNumericDisplayFormat = value
                NotifyPropertyChanged("TextSourceValueNumericDisplayFormat")
            End If
        End Set
    End Property

    ''' <summary>
    ''' When True, the username and password are sent as an HTTP Basic Authorization header on each
    ''' fetch.
    ''' </summary>
    Private _TextSourceUrlUseBasicAuth As Boolean
    <ViewTileLayoutSetting>
    Public Property TextSourceUrlUseBasicAuth As Boolean
        Get
            Return Me._TextSourceUrlUseBasicAuth
        End Get
        Set(value As Boolean)
            If Not Me._TextSourceUrlUseBasicAuth.Equals(value) Then
                Me._TextSourceUrlUseBasicAuth = value
                NotifyPropertyChanged("TextSourceUrlUseBasicAuth")
            End If
        End Set
    End Property

    Private _TextSourceUrlUsername As String
    <ViewTileLayoutSetting>
    Public Property TextSourceUrlUsername As String
        Get
            Return Me._TextSourceUrlUsername
        End Get
        Set(value As String)
            If Me._TextSourceUrlUsername Is Nothing OrElse Not Me._TextSourceUrlUsername.Equals(value) Then
                Me._TextSourceUrlUsername = value
                NotifyPropertyChanged("TextSourceUrlUsername")
            End If
        End Set
    End Property

    Private _TextSourceUrlPassword As String
    <ViewTileLayoutSetting>
    Public Property TextSourceUrlPassword As String
        Get
            Return Me._TextSourceUrlPassword
        End Get
        Set(value As String)
            If Me._TextSourceUrlPassword Is Nothing OrElse Not Me._TextSourceUrlPassword.Equals(value) Then
                Me._TextSourceUrlPassword = value
                NotifyPropertyChanged("TextSourceUrlPassword")
            End If
        End Set
    End Property

    Private _TextFontSize As Double = 12
    <ViewTileLayoutSetting>
    Public Property TextFontSize As Double
        Get
            Return Me._TextFontSize
        End Get
        Set(value As Double)
            If Not Me._TextFontSize.Equals(value) Then
                Me._TextFontSize = value
                NotifyPropertyChanged("TextFontSize")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as Segoe UI, matching the SetXml fallback name.
    ''' </summary>
    Private _TextFontFamily As New FontFamily("Segoe UI")
    <ViewTileLayoutSetting>
    Public Property TextFontFamily As FontFamily
        Get
            Return Me._TextFontFamily
        End Get
        Set(value As FontFamily)
            If Me._TextFontFamily Is Nothing OrElse Not Me._TextFontFamily.Equals(value) Then
                Me._TextFontFamily = value
                NotifyPropertyChanged("TextFontFamily")
            End If
        End Set
    End Property

    Private _TextFontWeight As FontWeight = FontWeights.Normal
    <ViewTileLayoutSetting>
    Public Property TextFontWeight As FontWeight
        Get
            Return Me._TextFontWeight
        End Get
        Set(value As FontWeight)
            If Not Me._TextFontWeight.Equals(value) Then
                Me._TextFontWeight = value
                NotifyPropertyChanged("TextFontWeight")
            End If
        End Set
    End Property

    Private _TextAlignment As TextAlignment = TextAlignment.Center
    <ViewTileLayoutSetting>
    Public Property TextAlignment As TextAlignment
        Get
            Return Me._TextAlignment
        End Get
        Set(value As TextAlignment)
            If Not Me._TextAlignment.Equals(value) Then
                Me._TextAlignment = value
                NotifyPropertyChanged("TextAlignment")
            End If
        End Set
    End Property

    Private _TextRotationAngle As Double = 0
    <ViewTileLayoutSetting>
    Public Property TextRotationAngle As Double
        Get
            Return Me._TextRotationAngle
        End Get
        Set(value As Double)
            If Not Me._TextRotationAngle.Equals(value) Then
                Me._TextRotationAngle = value
                NotifyPropertyChanged("TextRotationAngle")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Stored and saved only in this class; the On and Off texts are not substituted or fetched
    ''' here.
    ''' </summary>
    Private _TextValueOff As String
    <ViewTileLayoutSetting>
    Public Property TextValueOff As String
        Get
            Return Me._TextValueOff
        End Get
        Set(value As String)
            If Me._TextValueOff Is Nothing OrElse Not Me._TextValueOff.Equals(value) Then
                Me._TextValueOff = value
                NotifyPropertyChanged("TextValueOff")
            End If
        End Set
    End Property

    Private _TextValueOn As String
    <ViewTileLayoutSetting>
    Public Property TextValueOn As String
        Get
            Return Me._TextValueOn
        End Get
        Set(value As String)
            If Me._TextValueOn Is Nothing OrElse Not Me._TextValueOn.Equals(value) Then
                Me._TextValueOn = value
                NotifyPropertyChanged("TextValueOn")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Setting it also notifies FullImageLocationOff, which is derived from it.
    ''' </summary>
    Private _ImageLocationOff As String
    <ViewTileLayoutSetting>
    Public Property ImageLocationOff As String
        Get
            Return Me._ImageLocationOff
        End Get
        Set(value As String)
            If Me._ImageLocationOff Is Nothing OrElse Not Me._ImageLocationOff.Equals(value) Then
                Me._ImageLocationOff = value
                NotifyPropertyChanged("ImageLocationOff")
                NotifyPropertyChanged("FullImageLocationOff")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Empty or whitespace gives ""; a rooted path is returned as is and a relative one is combined
    ''' with the layout base path, and any path error yields "".
    ''' </summary>
    Public ReadOnly Property FullImageLocationOff As String
        Get
            If String.IsNullOrWhiteSpace(Me._ImageLocationOff) Then Return ""

            Try
                ' e.g. with base path C:\Layouts, "off.png" becomes C:\Layouts\off.png, while
                ' D:\img\off.png is returned unchanged.
                If IO.Path.IsPathRooted(Me._ImageLocationOff) Then Return Me._ImageLocationOff
                Return IO.Path.Combine(_LayoutBasePath, Me._ImageLocationOff)

            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Private _ImageLocationOn As String
    <ViewTileLayoutSetting>
    Public Property ImageLocationOn As String
        Get
            Return Me._ImageLocationOn
        End Get
        Set(value As String)
            If Me._ImageLocationOn Is Nothing OrElse Not Me._ImageLocationOn.Equals(value) Then
                Me._ImageLocationOn = value
                NotifyPropertyChanged("ImageLocationOn")
                NotifyPropertyChanged("FullImageLocationOn")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same resolution rules as FullImageLocationOff, applied to the On location.
    ''' </summary>
    Public ReadOnly Property FullImageLocationOn As String
        Get
            If String.IsNullOrWhiteSpace(Me._ImageLocationOn) Then Return ""

            Try
                If IO.Path.IsPathRooted(Me._ImageLocationOn) Then Return Me._ImageLocationOn
                Return IO.Path.Combine(_LayoutBasePath, Me._ImageLocationOn)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    Private _BackgroundColorOff As Color?
    <ViewTileLayoutSetting>
    Public Property BackgroundColorOff As Color?
        Get
            Return Me._BackgroundColorOff
        End Get
        Set(value As Color?)
            If Me._BackgroundColorOff Is Nothing OrElse Not Me._BackgroundColorOff.Equals(value) Then
                Me._BackgroundColorOff = value
                NotifyPropertyChanged("BackgroundColorOff")
            End If
        End Set
    End Property

    Private _TextColorOff As Color = Telerik.Windows.Controls.Office2019Palette.Palette.MainForegroundColor
    <ViewTileLayoutSetting>
    Public Property TextColorOff As Color
        Get
            Return Me._TextColorOff
        End Get
        Set(value As Color)
            If Not Me._TextColorOff.Equals(value) Then
                Me._TextColorOff = value
                NotifyPropertyChanged("TextColorOff")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as red, while the normal and Off background colours start as Nothing.
    ''' </summary>
    Private _BackgroundColorOn As Color? = Colors.Red
    <ViewTileLayoutSetting>
    Public Property BackgroundColorOn As Color?
        Get
            Return Me._BackgroundColorOn
        End Get
        Set(value As Color?)
            If Me._BackgroundColorOn Is Nothing OrElse Not Me._BackgroundColorOn.Equals(value) Then
                Me._BackgroundColorOn = value
                NotifyPropertyChanged("BackgroundColorOn")
            End If
        End Set
    End Property

    Private _TextColorOn As Color = Telerik.Windows.Controls.Office2019Palette.Palette.MainForegroundColor
    <ViewTileLayoutSetting>
    Public Property TextColorOn As Color
        Get
            Return Me._TextColorOn
        End Get
        Set(value As Color)
            If Not Me._TextColorOn.Equals(value) Then
                Me._TextColorOn = value
                NotifyPropertyChanged("TextColorOn")
            End If
        End Set
    End Property

    <ViewTileLayoutSetting>
    <Display(Name:="Image Position", Description:="Altering this Position controls how the image is positioned relative to any text")>
    Public ReadOnly Property ImagePosition As New ComponentPosition

    ''' <summary>
    ''' "{StationLogo}" (matched case-insensitively anywhere in the value) switches the image to the
    ''' current station's logo file.
    ''' </summary>
    Private _ImageLocation As String = "{StationLogo}"

    ''' <summary>
    ''' Full path of the Image to be displayed, or "{StationLogo}" to get the station logo
    ''' </summary>
    ''' <returns></returns>
    <ViewTileLayoutSetting>
    Public Property ImageLocation As String
        Get
            Return Me._ImageLocation
        End Get
        Set(value As String)
            If Me._ImageLocation Is Nothing OrElse Not Me._ImageLocation.Equals(value) Then
                Me._ImageLocation = value
                ' The image is reloaded before the notification, so bindings to ImageLocation see
                ' the new Image already in place.
                LoadImage()
                NotifyPropertyChanged("ImageLocation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resolves FullImageLocation and converts it to a bitmap through the cached converter; a
    ''' result that is not an ImageSource clears the image.
    ''' </summary>
    Private Sub LoadImage()
        If Me._ImageLocation > "" Then
            ' A conversion that throws leaves the previous Image untouched rather than clearing
            ' it.
            Try
                Dim o = New Common6.UI.UriToCachedBitmapImageConverter().Convert(Me.FullImageLocation, Nothing, Nothing, Globalization.CultureInfo.CurrentCulture)
                If TypeOf o Is ImageSource Then
                    Me.Image = o
                Else
                    Me.Image = Nothing
                End If
            Catch ex As Exception

            End Try


        Else
            ' An empty location clears the image straight away without calling the converter.
            Me.Image = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Resolves the displayed image path: the logo placeholder becomes the station logo file, or ""
    ''' if the station has none or no station is loaded, and relative paths are combined with the
    ''' layout base path.
    ''' </summary>
    Public ReadOnly Property FullImageLocation As String
        Get
            Dim s As String = Me._ImageLocation
            ' When the placeholder is present the whole value is replaced by the logo file name,
            ' not just the placeholder text.
            If s.IndexOf("{stationLogo}", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                'Display the station logo
                If Me._StationInfoVm?.HasStationLogo Then
                    s = Me._StationInfoVm?.StationLogoFilename
                Else
                    s = ""
                End If
            End If
            ' Empty or whitespace after substitution means there is nothing to load.
            If String.IsNullOrWhiteSpace(s) Then Return ""

            Try
                ' e.g. a logo file name of "logo.png" with base path C:\Layouts resolves to
                ' C:\Layouts\logo.png; any path error returns "".
                If IO.Path.IsPathRooted(s) Then Return s
                Return IO.Path.Combine(_LayoutBasePath, s)
            Catch ex As Exception
                Return ""
            End Try

        End Get
    End Property

    Private _Image As ImageSource
    ''' <summary>
    ''' Set only by LoadImage; notifies HasImage too, since that depends on it.
    ''' </summary>
    Public Property Image As ImageSource
        Get
            Return Me._Image
        End Get
        Set(value As ImageSource)
            If Me._Image Is Nothing OrElse Not Me._Image.Equals(value) Then
                Me._Image = value
                NotifyPropertyChanged("Image")
                NotifyPropertyChanged("HasImage")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when an image is loaded or a location is configured, even if the file failed to load.
    ''' </summary>
    Public ReadOnly Property HasImage As Boolean
        Get
            Return Me.Image IsNot Nothing Or Me._ImageLocation > ""
        End Get
    End Property

    Private _ImageBorderColor As Color?
    <ViewTileLayoutSetting>
    Public Property ImageBorderColor As Color?
        Get
            Return Me._ImageBorderColor
        End Get
        Set(value As Color?)
            If Me._ImageBorderColor Is Nothing OrElse Not Me._ImageBorderColor.Equals(value) Then
                Me._ImageBorderColor = value
                NotifyPropertyChanged("ImageBorderColor")
            End If
        End Set
    End Property

    Private _ImageBackgroundColor As Color?
    <ViewTileLayoutSetting>
    Public Property ImageBackgroundColor As Color?
        Get
            Return Me._ImageBackgroundColor
        End Get
        Set(value As Color?)
            If value Is Nothing OrElse Not Me._ImageBackgroundColor.Equals(value) Then
                Me._ImageBackgroundColor = value
                NotifyPropertyChanged("ImageBackgroundColor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts at 2 on every side, matching the SetXml fallback "2".
    ''' </summary>
    Private _ImageBorderThickness As Thickness = New Thickness(2)
    <ViewTileLayoutSetting>
    Public Property ImageBorderThickness As Thickness
        Get
            Return Me._ImageBorderThickness
        End Get
        Set(value As Thickness)
            If Not Me._ImageBorderThickness.Equals(value) Then
                Me._ImageBorderThickness = value
                NotifyPropertyChanged("ImageBorderThickness")
            End If
        End Set
    End Property

    <ViewTileLayoutSetting>
    Public ReadOnly Property HardwareLineAddress As New HardwareManagerBase.LineAddress


    ''' <summary>
    ''' One slot, so only one UpdateDisplayAsync fetch runs at a time; a second caller waits up to
    ''' five seconds and then gives up.
    ''' </summary>
    Private ReadOnly _UpdateInProgressSemaphore As New SemaphoreSlim(1)

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread when no synchronizing object is
    ''' set, so the property changes from the update are raised off the UI thread.
    ''' </summary>
    Private Async Sub AutoUpdateTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles AutoUpdateTimer.Elapsed
        Await Me.UpdateDisplayAsync()
    End Sub

    Private _AutoUpdate As Boolean
    <ViewTileLayoutSetting>
    Public Property AutoUpdate As Boolean
        Get
            Return Me._AutoUpdate
        End Get
        Set(value As Boolean)
            If Not Me._AutoUpdate.Equals(value) Then
                Me._AutoUpdate = value
                NotifyPropertyChanged("AutoUpdate")
            End If
        End Set
    End Property

    Private _AutoUpdateSeconds As Single
    <ViewTileLayoutSetting>
    Public Property AutoUpdateSeconds As Single
        Get
            Return Me._AutoUpdateSeconds
        End Get
        Set(value As Single)
            If Not Me._AutoUpdateSeconds.Equals(value) Then
                Me._AutoUpdateSeconds = value
                NotifyPropertyChanged("AutoUpdateSeconds")
            End If
        End Set
    End Property

    ''' <summary>
    ''' WithEvents links the timer to AutoUpdateTimer_Elapsed; replacing or clearing the field
    ''' detaches the old timer's handler.
    ''' </summary>
    Private WithEvents AutoUpdateTimer As System.Timers.Timer

    ''' <summary>
    ''' Restarts auto-update: the old timer is stopped, a new one created from AutoUpdateSeconds,
    ''' one update runs at once and the timer then repeats.
    ''' </summary>
    Friend Sub StartAutoUpdate()
        StopAutoUpdate()
        ' Seconds to milliseconds, e.g. 30 becomes a 30000 ms interval; System.Timers.Timer
        ' rejects an interval of zero or less.
        Me.AutoUpdateTimer = New System.Timers.Timer(Me._AutoUpdateSeconds * 1000) With {.AutoReset = True}
        ' Calls the handler directly so the text refreshes at once instead of after the first
        ' interval; being an Async Sub, it returns at its first await.
        AutoUpdateTimer_Elapsed(Nothing, Nothing)
        Me.AutoUpdateTimer.Start()
    End Sub

    ''' <summary>
    ''' Stops the timer and drops it; a fetch already running still finishes.
    ''' </summary>
    Friend Sub StopAutoUpdate()
        If Me.AutoUpdateTimer IsNot Nothing Then Me.AutoUpdateTimer.Stop()
        Me.AutoUpdateTimer = Nothing
    End Sub

    ''' <summary>
    ''' Loads station info and the image for the current StationId, respecting any lock; it needs
    ''' MyriadDatabase set first, otherwise the station info and logo are cleared.
    ''' </summary>
    Public Sub StartUp()
        Dim viewModel = If(Me._MyriadDatabase Is Nothing, Nothing, Me._MyriadDatabase.GetStationInfoViewModel(Me.StationId))
        Me._StationInfoVm = viewModel

        Me.StationInfo = If(viewModel Is Nothing, Nothing, viewModel.Model)
        LoadImage()
    End Sub

    ''' <summary>
    ''' The auto-update timer is not stopped here; StopAutoUpdate has to be called separately.
    ''' </summary>
    Public Sub Shutdown()
        'Do nothing
    End Sub

    Public Overrides Function ToString() As String
        Return ""
    End Function

    ''' <summary>
    ''' Fetches TextSourceUrl and writes the result into TextValue: the whole body, one JSON value
    ''' (optionally number-formatted), or an error text with the message in TextValueToolTip.
    ''' </summary>
    Public Async Function UpdateDisplayAsync() As Task
        ' Cleared before the URL check, so even a tile without a source URL loses an old error
        ' tooltip.
        Me.TextValueToolTip = Nothing
        If String.IsNullOrWhiteSpace(Me.TextSourceUrl) Then Exit Function

        ' If another fetch still holds the semaphore after five seconds this call returns with no
        ' change; the Finally below runs only once the slot was taken.
        If Not Await _UpdateInProgressSemaphore.WaitAsync(TimeSpan.FromSeconds(5)) Then Exit Function
        Try
            Dim httpVal As String = ""
            Using requestMessage = New HttpRequestMessage(HttpMethod.Get, Me.TextSourceUrl)
            ' The header is Base64 of the ASCII text "username:password", e.g. user "a" and
            ' password "b" encode "a:b".
            If Me.TextSourceUrlUseBasicAuth Then
                requestMessage.Headers.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Basic",
                                                                                                              Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(
                                                                                                                                     $"{Me.TextSourceUrlUsername}:{Me.TextSourceUrlPassword}")))
            End If


            ' Uses the shared HttpClient; the request and response are both disposed when the
            ' Using blocks end.
            Using response As HttpResponseMessage = Await WebUtilitiesShared.SharedHttpClient.SendAsync(requestMessage)
            ' A non-success status throws and lands in the outer Catch, which shows the general
            ' error text.
            response.EnsureSuccessStatusCode()

            httpVal = Await response.Content.ReadAsStringAsync()

            ' A blank body clears the displayed text rather than keeping the previous value.
            If String.IsNullOrWhiteSpace(httpVal) Then
                Me.TextValue = ""

            ElseIf Me.TextSourceValuePath > "" Then

                ' Only the "json:" prefix is handled; a path with any other prefix leaves
                ' TextValue as it was.
                If Me.TextSourceValuePath.StartsWith("json:", StringComparison.InvariantCultureIgnoreCase) Then

                    ' Drops the five-character "json:" prefix, so "json:$.data.temp" yields the
                    ' JSONPath "$.data.temp".
                    Dim v As String = Me.TextSourceValuePath.Substring(5)
                    If v > "" Then
                        Try
                            ' A body that is not a JSON object makes Parse throw, giving the
                            ' invalid-parser text with the parser message as tooltip.
                            Dim json As JObject = JObject.Parse(httpVal)
                            If json IsNot Nothing Then
                                ' Only the first token matching the path is used when the path
                                ' matches several.
                                Dim o = json.SelectTokens(v).FirstOrDefault
                                If String.IsNullOrWhiteSpace(Me.TextSourceValueNumericDisplayFormat) Then
                                    Me.TextValue = CStr(o)

                                Else
                                    Try
                                        ' e.g. a selected value of 21.456 with format "0.0"
                                        ' displays 21.5 in a culture that uses a dot for decimals;
                                        ' a value that can't become a Double shows the formatting
                                        ' error text.
                                        Dim d As Double = Convert.ToDouble(o)
                                        Me.TextValue = d.ToString(Me.TextSourceValueNumericDisplayFormat)
                                    Catch ex As Exception
                                        Me.TextValue = My.Resources.PlayoutStringResources.ErrorFormattingResultText
                                        Me.TextValueToolTip = ex.Message
                                    End Try

                                End If
                            End If


                        Catch ex As Exception
                            Me.TextValue = My.Resources.PlayoutStringResources.InvalidParserStringText
                            Me.TextValueToolTip = ex.Message
                        End Try
                    Else
                        ' "json:" with nothing after it shows the invalid-parser text with no
                        ' tooltip.
                        Me.TextValue = My.Resources.PlayoutStringResources.InvalidParserStringText
                    End If
                End If
            Else
                ' With no value path the raw response body is shown as it is.
                Me.TextValue = httpVal
            End If
            End Using
            End Using


        Catch ex As Exception
            ' Any request, status or read failure replaces the text with the general error text
            ' and puts the exception message in the tooltip.
            Me.TextValue = My.Resources.GeneralResources.ErrorText
            Me.TextValueToolTip = ex.Message
        Finally
            ' Always frees the slot after a taken wait, so a failed fetch can't block later
            ' updates.
            _UpdateInProgressSemaphore.Release()
        End Try
    End Function


End Class
