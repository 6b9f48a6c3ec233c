Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Windows.Controls
Imports System.Xml.Serialization
Imports GaldeLio.MyriadDatabaseCore6
Imports <xmlns="http://schemas.galdelio.com/myriad/2016/windowLayout">

Namespace Layouts

  ''' <summary>
  ''' A Layout Screen represents a collection of <see cref="Containers" /> that occupy some/all 
  ''' of the available screen.  A Screen may occupy multiple Monitors - it could occupy one, several,
  ''' part of at least one or some other arrangement.  A Screen does not (necessarily) relate directly 
  ''' to a Monitor - i.e. there's not necessarily a 1 -> 1 relationship.
  ''' </summary>
  <Serializable>
  <XmlType("screen", AnonymousType:=True)>
  Public Class LayoutScreen
    Inherits LayoutBase
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Contains the collection of Containers
    ''' </summary>
    Private _Containers As ObservableCollection(Of Container)

    ''' <summary>
    ''' Subtract 1 from ScreenNumber so Screen 1 has an Index of 0.
    ''' </summary>
    Private _Index As Short

    ''' <summary>
    ''' Identifies the number of rows available in which to lay out Containers
    ''' </summary>
    Private _TotalRows As Short

    ''' <summary>
    ''' Identifies the number of columns available in which to lay out Containers
    ''' </summary>
    Private _TotalColumns As Short

    ''' <summary>
    ''' Contains the holder that holds the contents of the screen, including the Containers
    ''' </summary>
    Private _View As Panel

    ''' <summary>
    ''' Contains the collection of Containers
    ''' </summary>
    ''' <value>Contains the collection of Containers</value>
    ''' <returns>The collection of Containers.</returns>
    <XmlArrayItem("containers", IsNullable:=False)>
    <Browsable(False)>
    Public Property Containers() As ObservableCollection(Of Container)
      Get
        ' Created on first read, so this getter never returns Nothing. This holds even after the
        ' setter was given Nothing or deserialization left the field unset.
        If _Containers Is Nothing Then
          _Containers = New ObservableCollection(Of Container)
        End If
        Return _Containers
      End Get
      Set(value As ObservableCollection(Of Container))
        ' Replaces the whole collection. Handlers attached to the old collection's
        ' CollectionChanged stay on the old one.
        _Containers = value
        NotifyPropertyChanged("Containers")
      End Set
    End Property

    ''' <summary>
    ''' Subtract 1 from ScreenNumber so Screen 1 has an Index of 0.
    ''' </summary>
    ''' <value>The required value, starting from 0.</value>
    ''' <returns>The actual value, starting from 0.</returns>
    <XmlAttribute("index")>
    <Browsable(False)>
    Public Property Index() As Short
      Get
        Return _Index
      End Get
      Set(value As Short)
        _Index = value
        NotifyPropertyChanged("Index")
        ' ScreenNumber is computed from Index, so its listeners must be told here as well.
        NotifyPropertyChanged("ScreenNumber")
      End Set
    End Property

    ''' <summary>
    ''' Identify the absolute screen number.
    ''' </summary>
    ''' <remarks>readonly - based on Index</remarks>
    Public ReadOnly Property ScreenNumber() As Integer
      Get
        ' Index 0 gives ScreenNumber 1. The sum is an Integer, so Index 32767 gives 32768 without
        ' overflowing.
        Return Index + 1
      End Get
    End Property

    ''' <summary>
    ''' Identifies the number of rows available in which to lay out Containers
    ''' </summary>
    ''' <value>The required value.</value>
    ''' <returns>The actual value.</returns>
    <XmlAttribute("totalRows")>
    <ViewTileLayoutSetting()>
    <Display(Name:="Number of Rows",
             Description:="The number of rows available to place containers within.")>
    Public Property TotalRows As Short
      Get
        Return _TotalRows
      End Get
      Set(value As Short)
        ' Zero or negative input becomes 1, so the grid always has at least one row. The
        ' notification is raised even when the value is unchanged.
        value = Max(value, CShort(1))
        _TotalRows = value
        NotifyPropertyChanged("TotalRows")
      End Set
    End Property

    ''' <summary>
    ''' Identifies the number of columns available in which to lay out Containers
    ''' </summary>
    ''' <value>The required value.</value>
    ''' <returns>The actual value.</returns>
    <XmlAttribute("totalColumns")>
    <ViewTileLayoutSetting()>
    <Display(Name:="Number of Columns",
             Description:="The number of columns available to place containers within.")>
    Public Property TotalColumns As Short
      Get
        Return _TotalColumns
      End Get
      Set(value As Short)
        value = Max(value, CShort(1))
        _TotalColumns = value
        NotifyPropertyChanged("TotalColumns")
      End Set
    End Property

    ''' <summary>
    ''' Contains the holder that holds the contents of the screen, including the Containers
    ''' </summary>
    ''' <value>Contains the holder that holds the contents of the screen, including the Containers</value>
    ''' <returns>The container holder for the screen.</returns>
    <XmlIgnore>
    <Browsable(False)>
    Public Property View() As Panel
      Get
        Return _View
      End Get
      Set(value As Panel)
        ' While _View is Nothing, every assignment notifies, including assigning Nothing again.
        If _View Is Nothing OrElse Not (_View.Equals(value)) Then
          _View = value
          NotifyPropertyChanged("View")
        End If
      End Set
    End Property

    ''' <summary>Occurs when a property value changes.</summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>Notifies listeners that a property value has changed.</summary>
    ''' <param name="propertyName">Name of the property used to notify listeners.</param>
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Instantiate the Layout Screen
    ''' </summary>
    Public Sub New()
      ' A screen has no parent path, so its Path is "\" followed by its Id, for example
      ' "\3f2a9c1b".
      MyBase.New(Nothing)
    End Sub

    ''' <summary>
    ''' Populates the screen with the details from the Xml.
    ''' </summary>
    ''' <param name="x">The Xml holding the screen definition.  Do not include the nodes that 
    ''' identify it as a screen.</param>
    ''' <returns>True if an entry was added successfully, False if it couldn't (generally because
    ''' the parameter was Nothing, empty or inaccurately markup.)</returns>
    Public Overrides Function SetXml(x As XElement) As Boolean
      If x Is Nothing Then
        Return False
      End If
      Try
        ' A value that won't convert throws, and the function returns False. Properties already
        ' set before the failure keep their new values.
        Index = CShort(x.@index)
        TotalRows = CShort(x.@totalRows)
        TotalColumns = CShort(x.@totalColumns)

        ' Containers are appended, not replaced, so loading into a screen that already has
        ' containers keeps the old ones. A container whose SetXml returns False is skipped
        ' silently.
        Dim colCont = (From ctx In x.<containers>.<container> Select ctx).ToList()
        For Each colContTemp In colCont
          ' Each container gets this screen's Path as its parent path, so its own Path nests
          ' beneath the screen's.
          Dim colContEntry As New Container(Path)
          If colContEntry.SetXml(colContTemp) Then
            Containers.Add(colContEntry)
          End If
        Next

        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Outputs the Xml that represents the current contents of the Layout Screen.
    ''' </summary>
    ''' <returns>Xml containing the definition of the layout Screen.</returns>
    Public Overrides Function GetXml() As XElement
      ' This namespace must match the imported Xml namespace, or SetXml's x.<containers> queries
      ' won't find these elements when they are read back.
      Dim ns As XNamespace = XNamespace.Get("http://schemas.galdelio.com/myriad/2016/windowLayout")
      Dim intElCont As New XElement(ns + "screen",
                                    New XAttribute("index", Index),
                                    New XAttribute("totalRows", TotalRows),
                                    New XAttribute("totalColumns", TotalColumns))

      ' The containers element is written even when there are no containers.
      Dim temp As New XElement(ns + "containers")
      For Each tl In Containers
        temp.Add(tl.GetXml)
      Next
      intElCont.Add(temp)

      Return intElCont
    End Function

  End Class

End Namespace
