' Container and ContainerPosition describe one layout container and where it sits on a grid, and
' convert both to and from XML in the window layout namespace. Container.SetXml reads the type
' attribute, a position child and the tile elements under tiles, building each Tile with the
' container's Path. GetXml writes the same shape back, so its output can be fed to SetXml again.
' Every setter raises PropertyChanged, so bound editors refresh. GetXml needs Position to be set
' first, either by SetXml or directly.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.ComponentModel.DataAnnotations
Imports System.Collections.ObjectModel
Imports System.Xml.Linq
Imports System.Windows
Imports <xmlns="http://schemas.galdelio.com/myriad/2016/windowLayout">


Namespace Layouts

    ''' <summary>
    ''' A LayoutBase element that holds a container type, a grid position and an ordered list of
    ''' tiles.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(AnonymousType:=True)>
    Public Class Container
        Inherits LayoutBase
        Implements INotifyPropertyChanged

        Private [_Position] As ContainerPosition
        <MyriadDatabaseCore6.ViewTileLayoutSetting()>
        <Display(Name:="Position", Description:="The position of this Container on the selected screen")>
        Public Property Position As ContainerPosition
            Get
                Return [_Position]
            End Get
            Set(value As ContainerPosition)
                [_Position] = value
                NotifyPropertyChanged("Position")
            End Set
        End Property

        Private [_Tiles] As ObservableCollection(Of Tile)
        <XmlArrayItem("tile", IsNullable:=False)>
        <Browsable(False)>
        Public Property Tiles As ObservableCollection(Of Tile)
            Get
                ' The collection is created on first read, so SetXml's Add and GetXml's loop
                ' always get a collection; assigning Nothing just means the next read starts a new
                ' empty one.
                If [_Tiles] Is Nothing Then [_Tiles] = New ObservableCollection(Of Tile)
                Return [_Tiles]
            End Get
            Set(value As ObservableCollection(Of Tile))
                [_Tiles] = value
                NotifyPropertyChanged("Tiles")
            End Set
        End Property

        Private [_Type] As ContainerTypeEnum
        <XmlAttribute()>
        <Browsable(False)>
        Public Property [Type] As ContainerTypeEnum
            Get
                Return [_Type]
            End Get
            Set(value As ContainerTypeEnum)
                [_Type] = value
                NotifyPropertyChanged("Type")
            End Set
        End Property

        ''' <summary>
        ''' The path goes to the base class and comes back through Path, which SetXml hands to every
        ''' Tile it creates.
        ''' </summary>
        Sub New(parentPath As String)
            MyBase.New(parentPath)
        End Sub


        Private [_View] As FrameworkElement
        ''' <summary>
        ''' The view exists only at runtime and is never written to XML.
        ''' </summary>
        <XmlIgnore()>
        <Browsable(False)>
        Public Property View As FrameworkElement
            Get
                Return [_View]
            End Get
            Set(value As FrameworkElement)
                ' A notification fires only when the view changes or when the current view is
                ' Nothing, so setting the same element again stays silent.
                If [_View] Is Nothing OrElse Not [_View].Equals(value) Then
                    [_View] = value
                    Me.NotifyPropertyChanged("View")
                End If
            End Set
        End Property


        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private Sub NotifyPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public Overrides Function SetXml(x As XElement) As Boolean
            If x Is Nothing Then Return False
            Try
                ' If the attribute is missing or does not parse, Type is not assigned and keeps
                ' its earlier value. The tab default only seeds TryParse.
                Dim tempType As ContainerTypeEnum = ContainerTypeEnum.tab
                ' The parse ignores case, so type="Frame" and type="frame" both give frame.
                If [Enum].TryParse(x.@type, True, tempType) Then Me.Type = tempType
                ' A new position replaces the old one. Its SetXml result is not checked, so a
                ' missing position element leaves the new object's fields at their zero defaults.
                Me.Position = New ContainerPosition()
                Me.Position.SetXml(x.<position>.FirstOrDefault())
                ' Only tile elements nested under tiles in the imported namespace are read.
                Dim taps = (From p In x.<tiles>.<tile> Select p).ToList
                For Each e As XElement In taps
                    ' Tiles are appended without clearing first, so calling SetXml twice on one
                    ' instance adds the tiles twice.
                    Dim t As New Tile(Path)
                    ' A tile whose own SetXml returns False is dropped, and the rest still load.
                    If t.SetXml(e) Then Me.Tiles.Add(t)
                Next
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Overrides Function GetXml() As XElement
            Dim n As XNamespace = GetXmlNamespace()
            Dim x As XElement
            ' Type is written as its enum name, for example "frame", which SetXml parses back.
            x = New XElement(n + "container", New XAttribute(CType("type", XName), Me.[Type].ToString()))
            x.Add(Me.Position.GetXml)
            ' The tiles element is written even when there are no tiles, matching the path SetXml
            ' reads.
            Dim ta As New XElement(n + "tiles")
            For Each t As Tile In Me.Tiles
                ta.Add(t.GetXml)
            Next
            x.Add(ta)
            Return x
        End Function

        ''' <summary>
        ''' The numeric values 0 and 1 are set explicitly, and the Description text is the label
        ''' shown for each choice.
        ''' </summary>
        Public Enum ContainerTypeEnum
            <Description("Tab")>
            tab = 0
            <Description("Frame")>
            frame = 1
        End Enum

    End Class

    ''' <summary>
    ''' Holds grid coordinates as Short values. Row and Column are kept at 0 or above, and both
    ''' spans at 1 or above.
    ''' </summary>
    <Serializable()>
    <XmlTypeAttribute(AnonymousType:=True)>
    Public Class ContainerPosition
        Implements INotifyPropertyChanged

        Private [_Row] As Short
        <XmlAttribute()>
        <MyriadDatabaseCore6.ViewTileLayoutSetting()>
        <Display(Name:="Row", Description:="The Row that the top left corner of the View should be in.")>
        Public Property Row As Short
            Get
                Return [_Row]
            End Get
            Set(value As Short)
                ' Negative rows are clamped, so a value of -3 is stored as 0.
                If value < 0 Then value = 0
                [_Row] = value
                NotifyPropertyChanged("Row")
            End Set
        End Property

        Private [_Column] As Short
        <XmlAttribute()>
        <MyriadDatabaseCore6.ViewTileLayoutSetting()>
        <Display(Name:="Column", Description:="The Column that the top left corner of the View should be in.")>
        Public Property Column As Short
            Get
                Return [_Column]
            End Get
            Set(value As Short)
                If value < 0 Then value = 0
                [_Column] = value
                NotifyPropertyChanged("Column")
            End Set
        End Property

        Private [_RowSpan] As Short
        <XmlAttribute()>
        <MyriadDatabaseCore6.ViewTileLayoutSetting()>
        <Display(Name:="Row Span", Description:="How many Rows should the View be vertically displayed across.")>
        Public Property RowSpan As Short
            Get
                Return [_RowSpan]
            End Get
            Set(value As Short)
                ' A span below one would cover no cells, so 0 or -2 is stored as 1.
                If value < 1 Then value = 1
                [_RowSpan] = value
                NotifyPropertyChanged("RowSpan")
            End Set
        End Property

        Private [_ColumnSpan] As Short
        <XmlAttribute()>
        <MyriadDatabaseCore6.ViewTileLayoutSetting()>
        <Display(Name:="Column Span", Description:="How many Columns should the view be horizontally displayed across.")>
        Public Property ColumnSpan As Short
            Get
                Return [_ColumnSpan]
            End Get
            Set(value As Short)
                If value < 1 Then value = 1
                [_ColumnSpan] = value
                NotifyPropertyChanged("ColumnSpan")
            End Set
        End Property

        Sub New()

        End Sub

        Public Function SetXml(x As XElement) As Boolean
            If x Is Nothing Then Return False
            ' The name check ignores case and namespace, so a POSITION element is accepted too.
            If Not x.Name.LocalName.ToLower = "position" Then Return False
            Try
                ' Text that cannot convert to Short throws and is caught. In that case False is
                ' returned and any earlier properties in this block are already set.
                Me.Row = CShort(x.@row)
                Me.Column = CShort(x.@column)
                ' The spans are raised to at least 1 here as well as in the setters, so
                ' rowSpan="0" loads as 1.
                Me.RowSpan = Max(CShort(x.@rowSpan), 1S)
                Me.ColumnSpan = Max(CShort(x.@columnSpan), 1S)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function GetXml() As XElement
            Dim n As XNamespace = GetXmlNamespace()
            Dim x As XElement
            ' The attribute names match the ones SetXml reads, so a position element survives a
            ' round trip unchanged.
            x = New XElement(n + "position", New XAttribute(CType("row", XName), Me.Row), New XAttribute(CType("column", XName), Me.Column), New XAttribute(CType("rowSpan", XName), Me.RowSpan), New XAttribute(CType("columnSpan", XName), Me.ColumnSpan))
            Return x
        End Function

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub NotifyPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public Overrides Function ToString() As String
            ' An empty string is returned, so anything that displays the position through ToString
            ' shows it as blank text.
            Return ""
        End Function

    End Class
End Namespace
