Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Windows.Controls
Imports System.Xml.Serialization
Imports GaldeLio.MyriadDatabaseCore6
Imports <xmlns="http://schemas.galdelio.com/myriad/2016/windowLayout">

Namespace Layouts

  ''' <summary>
  ''' Represents a specific Tile that will contain content (any View).
  ''' </summary>
  <Serializable()>
  <XmlType(AnonymousType:=True)>
  Public Class Tile
    Inherits LayoutBase
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The type of tile it is (GUI ViewBase ClassName)
    ''' </summary>
    Private _Type As String

    ''' <summary>
    ''' Used to identify the header on the Tile when the Tile is holding a TabbedDocument in the PublishingView.
    ''' </summary>
    Private _Header As String

    ''' <summary>
    ''' Used to identify if the Ribbon (1st item) is the Minimised, or Maximised version.
    ''' </summary>
    Private _RibbonIsMinimised As Boolean = False

    ''' <summary>
    ''' Holds the first child element of the settings element, not the settings element itself.
    ''' </summary>
    Private _TileSettings As XElement

    ''' <summary>
    ''' Contains the View that will be contained within the Tile
    ''' </summary>
    Private _View As IViewTile

    ''' <summary>
    ''' Contains the holder that holds the contents of the container, including the View
    ''' </summary>
    Private _ViewHolder As ContentControl

    Public Sub New(parentLayoutPath As String)
      MyBase.New(parentLayoutPath)
    End Sub

    ''' <summary>
    ''' The type of tile it is (GUI ViewBase ClassName)
    ''' </summary>
    ''' <value>The required value</value>
    ''' <returns>The actual value</returns>
    <XmlAttribute()>
    <Browsable(False)>
    Public Property Type() As String
      Get
        Return _Type
      End Get
      Set(value As String)
        _Type = value
        NotifyPropertyChanged("Type")
        ' ToString returns Type, so anything bound to the display text must be told to refresh.
        NotifyPropertyChanged("ToString")
      End Set
    End Property

    ''' <summary>
    ''' Used to identify the header on the Tile when the Tile is holding a TabbedDocument in the PublishingView.
    ''' </summary>
    ''' <value>The required value</value>
    ''' <returns>The actual value</returns>
    <XmlAttribute()>
    <ViewTileLayoutSetting>
    <Display(Name:="Tab Header",
             Description:="If the View is contained with a Tab, then this is the caption that will be shown on the Tab")>
    Public Property Header() As String
      Get
        Return _Header
      End Get
      Set(value As String)
        _Header = value
        NotifyPropertyChanged("Header")
        NotifyPropertyChanged("ToString")
      End Set
    End Property

    ''' <summary>
    ''' Used to identify if the ribbon (maximised view) is minimised.
    ''' </summary>
    ''' <value>The required value</value>
    ''' <returns>The actual value</returns>
    <XmlAttribute()>
    <ViewTileLayoutSetting>
    <Display(Name:="Ribbon minimised",
             Description:="If the View contains a ribbon, this controls whether it is minimised or shown fully expanded.")>
    Public Property RibbonIsMinimised() As Boolean
      Get
        Return _RibbonIsMinimised
      End Get
      Set(value As Boolean)
        _RibbonIsMinimised = value
        ' Pushes the value to the live view so a property grid edit takes effect at once. Without
        ' a view, the value is only stored.
        If View IsNot Nothing Then
          View.IsRibbonMinimised = value
        End If
        NotifyPropertyChanged("RibbonIsMinimised")
      End Set
    End Property

    ''' <summary>
    ''' Additional settings specific to the View held in the Tile.
    ''' </summary>
    ''' <value>The required value</value>
    ''' <returns>The actual value</returns>
    <XmlElement()>
    <Browsable(False)>
    Public Property TileSettings() As XElement
      Get
        Return _TileSettings
      End Get
      Set(value As XElement)
        _TileSettings = value
        NotifyPropertyChanged("TileSettings")
      End Set
    End Property

    ''' <summary>
    ''' Contains the View that will be contained within the Tile
    ''' </summary>
    ''' <value>Contains the View that will be contained within the Tile</value>
    ''' <returns>The View being held in the tile.</returns>
    <XmlIgnore>
    <ViewTileLayoutSetting>
    <Display(Name:="Tile Settings",
             Description:="Some Tiles have additional settings that relate to their specific appearance or behaviour.")>
    Public Property View() As IViewTile
      Get
        Return _View
      End Get
      Set(value As IViewTile)
        ' While _View is Nothing, every assignment notifies, including assigning Nothing again.
        If _View Is Nothing OrElse Not _View.Equals(value) Then
          _View = value
          NotifyPropertyChanged("View")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Contains the holder that holds the contents of the container, including the View
    ''' </summary>
    ''' <value>Contains the holder that holds the contents of the container, including the View</value>
    ''' <returns>The content holder for this tile, if any (not stored in the Xml)</returns>
    <XmlIgnore>
    <Browsable(False)>
    Public Property ViewHolder() As ContentControl
      Get
        Return _ViewHolder
      End Get
      Set(value As ContentControl)
        If _ViewHolder Is Nothing OrElse Not _ViewHolder.Equals(value) Then
          _ViewHolder = value
          NotifyPropertyChanged("ViewHolder")
        End If
      End Set
    End Property

    ''' <summary>Occurs when a property value changes.</summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>Notifies listeners that a property value has changed.</summary>
    ''' <param name="propertyName">Name of the property used to notify listeners.</param>
    Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Populates the screen with the details from the Xml.
    ''' </summary>
    ''' <param name="x">The Xml holding the tile definition.  Do not include the nodes that 
    ''' identify it as a tile.</param>
    ''' <returns>True if an entry was added successfully, False if it couldn't (generally because
    ''' the parameter was Nothing, empty or inaccurately markup.)</returns>
    Public Overrides Function SetXml(x As XElement) As Boolean
      If x Is Nothing Then Return False
      Try
        ' A missing attribute leaves Type or Header as Nothing. GetXml writes a Nothing Header as
        ' "".
        Type = CStr(x.@type)
        Header = CStr(x.@header)
        ' The nested Try keeps a malformed ribbonIsMinimised value from failing the whole tile.
        ' "true" or "false" in any case converts, while a value like "yes" throws and becomes
        ' False here.
        Try
          Dim tempVal = CStr(x.@ribbonIsMinimised)
          If tempVal IsNot Nothing Then
            RibbonIsMinimised = CBool(tempVal)
          Else
            RibbonIsMinimised = False
          End If
        Catch ex As Exception
          'If failed to convert, then just set it to false.
          RibbonIsMinimised = False
        End Try
        ' Only the first element inside the first settings element is kept, and any others are
        ' dropped. Without a settings element, TileSettings keeps its previous value.
        Dim eleCfg = x.<settings>.FirstOrDefault
        If eleCfg IsNot Nothing Then
          TileSettings = eleCfg.Elements.FirstOrDefault
        End If

        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Outputs the Xml that represents the current contents of the Layout Tile.
    ''' </summary>
    ''' <returns>Xml containing the definition of the layout Screen.</returns>
    Public Overrides Function GetXml() As XElement
      ' A live view takes precedence: its settings and ribbon state are copied back before
      ' writing, so changes made inside the view are saved.
      If View IsNot Nothing Then
        TileSettings = View.GetXml
        RibbonIsMinimised = View.IsRibbonMinimised
      End If

      Dim ns As XNamespace = XNamespace.Get("http://schemas.galdelio.com/myriad/2016/windowLayout")
      Return New XElement(ns + "tile",
                      If(Type IsNot Nothing,
                      New XAttribute("type", Type),
                      Nothing),
                      New XAttribute("header", If(Header, "")),
                      If(RibbonIsMinimised,
                      New XAttribute("ribbonIsMinimised", RibbonIsMinimised),
                      Nothing),
                      New XElement(ns + "settings",
                                   TileSettings))
    End Function

    ''' <summary>
    ''' Returns a string representation of the object
    ''' </summary>
    ''' <returns>A string that represents the object.</returns>
    Public Overrides Function ToString() As String
      ' Shows only Type, so tiles of the same type look identical. A Nothing Type gives empty
      ' text.
      Return String.Format("{0}", Type)
    End Function

  End Class

End Namespace
