' Holds a window layout made of a header, a version, a margin, a background colour, a suggested
' aspect ratio and a list of screens, where each screen holds containers of tiles. It raises
' PropertyChanged so bound UI can follow edits. LoadFromFile reads a LINQ to XML document whose
' root must be named "layout", copies its attributes into the properties and, unless only header
' information is wanted, builds LayoutScreen objects from the screen elements. SaveToFile writes
' the same shape back out. The tile helpers and SendMetricsStatistics walk the same screen,
' container, tile hierarchy, and file errors are reported through ___BRDebug and returned as False
' instead of being thrown.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.PlayoutCoreShared
Imports System.Xml.Serialization

Namespace Layouts
''' <summary>
''' The XML serializer attributes map the class to a "layout" root in the windowLayout namespace,
''' which is the same element and namespace that LoadFromFile and SaveToFile handle by hand.
''' </summary>
<System.Serializable()>
<System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True),
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://schemas.galdelio.com/myriad/2016/windowLayout",
     IsNullable:=False, ElementName:="layout")>
Public Class Layout
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The propName string must match the property name exactly, or bindings listening for that
    ''' property will not update.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    Private _Filename As String

    Public Property Filename As String
        Get
            Return _Filename
        End Get
        Set
            ' A Nothing current value always counts as a change, so the first assignment raises
            ' the event even when Value is also Nothing.
            If _Filename Is Nothing OrElse Not _Filename.Equals(Value) Then
                _Filename = Value
                NotifyPropertyChanged("Filename")
            End If
        End Set
    End Property

    Private _Screens As ObjectModel.ObservableCollection(Of LayoutScreen)

    <System.Xml.Serialization.XmlElementAttribute("screens")>
    Public Property Screens As ObjectModel.ObservableCollection(Of LayoutScreen)
        Get
            ' The collection is created lazily on first read, so callers of Screens never get
            ' Nothing, but _Screens stays Nothing until then, and the tile helpers test for that.
            If _Screens Is Nothing Then
                _Screens = New System.Collections.ObjectModel.ObservableCollection(Of LayoutScreen)()
            End If
            Return _Screens
        End Get
        Set
            ' ObservableCollection does not override Equals, so this compares references.
            ' Assigning a different instance raises the event even if it holds the same screens.
            If _Screens Is Nothing OrElse Not _Screens.Equals(Value) Then
                _Screens = Value
                NotifyPropertyChanged("Screens")
            End If
        End Set
    End Property

    Private _Header As String

    <System.Xml.Serialization.XmlAttributeAttribute("header"), ViewTileLayoutSetting>
    Public Property Header As String
        Get
            Return _Header
        End Get
        Set
            ' Unlike the other setters, this one raises PropertyChanged on every assignment, even
            ' when the value is unchanged.
            _Header = Value
            NotifyPropertyChanged("Header")
        End Set
    End Property

    Private _Version As Single

    <System.Xml.Serialization.XmlAttributeAttribute("version")>
    Public Property Version As Single
        Get
            Return _Version
        End Get
        Set
            If Not _Version.Equals(Value) Then
                _Version = Value
                NotifyPropertyChanged("Version")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The default is 3 device-independent units on all four sides.
    ''' </summary>
    Private _Margin As Windows.Thickness = New Windows.Thickness(3.0#)

    <ViewTileLayoutSetting>
    <Display(Name:="Margin", Description:="The outer margin around all of the Containers on this Screen")>
    Public Property Margin As Windows.Thickness
        Get
            Return _Margin
        End Get
        Set
            If Not _Margin.Equals(Value) Then
                _Margin = Value
                NotifyPropertyChanged("Margin")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Field initializers run before Sub New, and the constructor always replaces this value with a
    ''' colour based on the theme.
    ''' </summary>
    Private _BackgroundColor As Windows.Media.Color = Windows.Media.Color.FromArgb(63, 0, 0, 0)

    <ViewTileLayoutSetting>
    <Display(Name:="Background Colour", Description:="The colour of the background of the screen")>
    Public Property BackgroundColor As Windows.Media.Color
        Get
            Return _BackgroundColor
        End Get
        Set
            If Not _BackgroundColor.Equals(Value) Then
                _BackgroundColor = Value
                NotifyPropertyChanged("BackgroundColor")
            End If
        End Set
    End Property

    Sub New()
        ' The theme is read only once, at construction. A backgroundColor attribute read by
        ' LoadFromFile later overrides the result.
        Select Case TelerikMethods.Current.Theme
            Case TelerikMethods.ThemeEnum.Dark
                BackgroundColor = Windows.Media.Colors.Black
            Case Else
                BackgroundColor = Windows.Media.Color.FromArgb(255, 64, 64, 64)
        End Select
    End Sub

    <System.Xml.Serialization.XmlAttributeAttribute("suggestedAspectRatio")>
    Public Property SuggestedAspectRatio As ScreenAspectRatioEnum
        Get
            Return _SuggestedAspectRatio
        End Get
        Set
            If Not _SuggestedAspectRatio.Equals(Value) Then
                _SuggestedAspectRatio = Value
                NotifyPropertyChanged("SuggestedAspectRatio")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The field is declared after its property, which VB allows. Its r4x3 default matches the
    ''' reset used in LoadFromFile.
    ''' </summary>
    Private _SuggestedAspectRatio As ScreenAspectRatioEnum = ScreenAspectRatioEnum.r4x3

    ''' <summary>
    ''' Returns Nothing when the Screens collection has never been created. Otherwise it returns
    ''' tiles in screen, container, tile order. Any exception during the flattening, such as a
    ''' screen whose Containers is Nothing, gives an empty list instead of a partial one.
    ''' </summary>
    Public Function AllTiles() As List(Of Tile)
        If _Screens Is Nothing Then
            Return Nothing
        Else
            Try
                Return (From s In _Screens
                        From c In s.Containers
                        From p In c.Tiles
                        Select p).ToList
            Catch ex As Exception
                Return New List(Of Tile)
            End Try
        End If
    End Function

    ''' <summary>
    ''' The filter checks the runtime type of each tile's View. A Nothing View fails the TypeOf
    ''' test, so that tile is left out.
    ''' </summary>
    Public Function AllTilesOfViewType(Of T)() As List(Of Tile)
        If _Screens Is Nothing Then
            Return Nothing
        Else
            Try
                Return (From s In _Screens
                        From c In s.Containers
                        From p In c.Tiles
                        Where TypeOf (p.View) Is T
                        Select p).ToList
            Catch ex As Exception
                Return New List(Of Tile)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Each View is cast to FrameworkElement. One view of another type throws InvalidCastException,
    ''' which turns the whole result into an empty list. IsVisible is WPF's rendered visibility, so
    ''' it is also False when an ancestor is hidden.
    ''' </summary>
    Public Function AllVisibleTiles() As List(Of Tile)
        If _Screens Is Nothing Then
            Return Nothing
        Else
            Try
                Return (From s In _Screens
                        From c In s.Containers
                        From p In c.Tiles
                        Where p.View IsNot Nothing AndAlso
                            CType(p.View, Windows.FrameworkElement).IsVisible
                        Select p).ToList
            Catch ex As Exception
                Return New List(Of Tile)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Screens read from the file are appended to the existing Screens collection without clearing
    ''' it. When headerInfoOnly is True, only the root attributes are read.
    ''' </summary>
    Public Function LoadFromFile(filename As String,
                                 headerInfoOnly As Boolean,
                                 silentMode As Boolean) As Boolean

        Dim msg As String

        msg = "Loading file '" & filename & "', headerInfoOnly:" & headerInfoOnly
        ___BRDebug.EnterMethod(msg)

        Try
            ' The file is opened for reading only, but it shares Read, Write and Delete access, so
            ' it can still be read while another process holds it open for writing.
            Using fileStream As IO.FileStream = IO.File.Open(filename,
                                                             IO.FileMode.Open,
                                                             IO.FileAccess.Read,
                                                             IO.FileShare.Read Or
                                                             IO.FileShare.Write Or
                                                             IO.FileShare.Delete)

                Dim thisNode = XDocument.Load(fileStream).Root

                ' Only the local name is checked here. The screens lookup further down also
                ' requires the windowLayout namespace.
                If thisNode Is Nothing OrElse (Not thisNode.Name.LocalName.Equals("layout", StringComparison.InvariantCulture)) Then
                    ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.ReadingLayoutInformationFromLayoutFileText,
                                                         filename), Nothing, silentMode)
                    msg = "Failed to process xml in file"
                    ___BRDebug.ExitMethod(msg)
                    Return False
                End If

                Me.Header = thisNode.@header
                ' A missing version attribute gives Nothing, which Convert.ToSingle turns into 0.
                ' Non-numeric text throws, and the outer catch turns that into a False return.
                Me.Version = Convert.ToSingle(thisNode.@version, System.Globalization.CultureInfo.InvariantCulture)
                Dim aMarginStr As String = thisNode.@margin
                ' VB compares a Nothing string as equal to "", so a missing or empty attribute
                ' leaves the current margin as it is.
                If aMarginStr > "" Then
                    Dim aMargin As New System.Windows.ThicknessConverter
                    Try
                        ' A margin that cannot be parsed is reported, but loading continues with
                        ' the previous margin.
                        Me.Margin = CType(aMargin.ConvertFromInvariantString(aMarginStr), Windows.Thickness)
                    Catch ex As Exception
                        ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.ReadingMarginStringText,
                                                             aMarginStr), ex, silentMode)
                    End Try
                End If
                Dim aBackgoundColorStr As String = thisNode.@backgroundColor
                If aBackgoundColorStr > "" Then
                    Try
                        ' SaveToFile writes the colour with Color.ToString in "#AARRGGBB" form,
                        ' which ColorConverter parses back here. Named colours are accepted too.
                        Me.BackgroundColor = CType(System.Windows.Media.ColorConverter.ConvertFromString(aBackgoundColorStr), Windows.Media.Color)
                    Catch ex As Exception
                        ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.ReadingBackgroundcolorStringText,
                                                             aBackgoundColorStr), ex, silentMode)
                    End Try
                End If

                Me.SuggestedAspectRatio = ScreenAspectRatioEnum.r4x3   'default assignment
                ' Case is ignored, so "R4X3" also matches. Because a property is passed ByRef, VB
                ' copies the result back through the setter after the call.
                System.Enum.TryParse(thisNode.@suggestedAspectRatio, True, Me.SuggestedAspectRatio)

                If Not headerInfoOnly Then
                    Try
                        ' Only elements in the windowLayout namespace are read. Val sorts the
                        ' index values as numbers, so indexes "10", "2" and "1" load as 1, 2, 10,
                        ' and a missing or non-numeric index counts as 0.
                        Dim aElements = (From s In thisNode.Elements(XName.Get("screens", "http://schemas.galdelio.com/myriad/2016/windowLayout")).Elements(XName.Get("screen", "http://schemas.galdelio.com/myriad/2016/windowLayout"))
                                         Order By Val(s.@index)
                                         Select s).ToList
                        For Each screenElement In aElements
                            Dim newScreen As New LayoutScreen
                            ' When SetXml returns False, that screen is dropped and loading goes
                            ' on without a report.
                            If newScreen.SetXml(screenElement) Then
                                Me.Screens.Add(newScreen)
                            End If
                        Next
                    Catch ex As Exception
                        ' Properties already set from the root, and screens already added, stay in
                        ' place even though the method returns False.
                        ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.ReadingInformationFromLayoutFileText,
                                                             filename), ex, silentMode)
                        msg = "Failed to process xml in file"
                        ___BRDebug.ExitMethod(msg)
                        Return False
                    End Try
                End If

                ' Filename is set only after a successful read, including a read with
                ' headerInfoOnly.
                Me.Filename = filename

                msg = "Success"
                ___BRDebug.ExitMethod(msg)
                Return True
            End Using

        Catch ex As Exception
            ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.ReadingLayoutFrom0Text,
                                                 filename), ex, silentMode)
            msg = "failed to read file"
            ___BRDebug.ExitMethod(msg)
            Return False
        End Try

    End Function

    Public Function SaveToFile(filename As String, silentMode As Boolean) As Boolean

        ___BRDebug.EnterMethod2(DebugMode.Verbose, "")
        Try
            ' Every save stamps version 5, and this raises PropertyChanged when the version was
            ' different.
            Me.Version = 5
            Dim _doc As New XDocument(New XDeclaration("1.0", "utf-8", "yes"))
            Dim layoutNS As XNamespace = "http://schemas.galdelio.com/myriad/2016/windowLayout"
            Dim xsiNS As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"
            Dim layoutNode As XElement =
                New XElement(
                    layoutNS + "layout",
                    New XAttribute("header", Me.Header & ""),
                    New XAttribute("version", Me.Version.ToString(Globalization.CultureInfo.InvariantCulture)),
                    New XAttribute("margin", Me.Margin.ToString),
                    New XAttribute("backgroundColor", Me.BackgroundColor.ToString),
                    New XAttribute("suggestedAspectRatio", Me.SuggestedAspectRatio.ToString),
                    New XAttribute(XNamespace.Xmlns + "xsi", xsiNS),
                    New XAttribute(XNamespace.Xmlns + "wl", layoutNS),
                    New XAttribute(xsiNS + "schemaLocation", "urn:Layout Layout.xsd")
                    )

            Dim screensNode As New XElement(layoutNS + "screens")
            For Each sc In Me.Screens
                ' Screens are written in collection order. On reload they are sorted by the index
                ' each screen writes out.
                screensNode.Add(sc.GetXml)
            Next
            layoutNode.Add(screensNode)
            _doc.Add(layoutNode)

            ' The whole document is built before the file is opened, so an error while building
            ' the XML leaves the existing file untouched. FileMode.Create truncates the file only
            ' at this point.
            Using fileStream As IO.FileStream = IO.File.Open(filename,
                                                             IO.FileMode.Create,
                                                             IO.FileAccess.Write,
                                                             IO.FileShare.None)
                _doc.Save(fileStream)
            End Using

            ' Filename is updated only after the write has finished without an exception.
            Me.Filename = filename

            ___BRDebug.ExitMethod("Success")
            Return True

        Catch ex As Exception
            ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.SavingLayoutTo0Text,
                                      filename), ex, silentMode)
            ___BRDebug.ExitMethod("failed to save file")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Counts screens, containers and tiles, plus the tiles of each Type on each screen, and sends
    ''' them as one metrics event. For example, screen 0 with three tiles of one type and one of
    ''' another adds two entries, valued 3 and 1, with keys of the form
    ''' "screen0.tileCount.&lt;type&gt;".
    ''' </summary>
    Public Sub SendMetricsStatistics(metricPrefix As String,
                                     sharedProps As Generic.Dictionary(Of String, String))

        Dim sharedMetrics As New Generic.Dictionary(Of String, Double)

        If _Screens IsNot Nothing Then
            ' screenCount and screensCount are both added with the same value.
            sharedMetrics.Add("screenCount", _Screens.Count)

            'Summarise the number of screens/containers and tiles
            Dim containersCount As Integer = 0
            Dim tilesCount As Integer = 0

            sharedMetrics.Add("screensCount", _Screens.Count)
            For i = 0 To _Screens.Count - 1
                Dim s = _Screens(i)
                ' Type counts restart for each screen, so the same Type on two screens produces
                ' two separate keys.
                Dim allTypesCount As New Generic.Dictionary(Of String, Integer)
                ' Screens with Nothing Containers and containers with Nothing Tiles are skipped
                ' instead of throwing, which differs from the LINQ helpers above.
                If s.Containers IsNot Nothing Then
                    containersCount += s.Containers.Count
                    For Each c In s.Containers
                        If c.Tiles IsNot Nothing Then
                            tilesCount += c.Tiles.Count
                            For Each t In c.Tiles
                                ' Track view types
                                If (allTypesCount.ContainsKey(t.Type)) Then
                                    allTypesCount(t.Type) += 1
                                Else
                                    allTypesCount.Add(t.Type, 1)
                                End If
                            Next
                        End If
                        c = Nothing
                    Next
                End If

                ' Add the count for each type of tile (views)
                For Each keyPair In allTypesCount
                    sharedMetrics.Add($"screen{i.ToInvariantString}.tileCount.{keyPair.Key.ToString}", keyPair.Value)
                Next

                s = Nothing
            Next

            sharedMetrics.Add("containersCount", containersCount)
            sharedMetrics.Add("tilesCount", tilesCount)
        End If


        ' The event is sent even when Screens was never created. In that case it carries an empty
        ' metrics dictionary, under the name metricPrefix followed by ".Statistics".
        My.Application.AppMetrics.TrackEvent($"{metricPrefix}.Statistics",
                                             sharedProps,
                                             sharedMetrics)
    End Sub


End Class
End Namespace
