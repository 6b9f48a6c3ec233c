Namespace Layouts

  ''' <summary>
  ''' Base for layout parts. Each instance gets a random Id and a Path built from its parent's path.
  ''' </summary>
  Public MustInherit Class LayoutBase

    Protected Sub New(parentLayoutPath As String)
      ParentPath = parentLayoutPath
    End Sub

    ''' <summary>
    ''' Outputs the Xml that represents the current contents of the Layout Screen.
    ''' </summary>
    ''' <returns>Xml containing the definition of the layout Screen.</returns>
    Public MustOverride Function GetXml() As XElement

    ''' <summary>
    ''' Populates the screen with the details from the Xml.
    ''' </summary>
    ''' <param name="x">The Xml holding the screen definition.</param>
    ''' <returns>True if an entry was added successfully, False if it couldn't (generally because
    ''' the parameter was Nothing, empty or inaccurately markup.)</returns>
    Public MustOverride Function SetXml(x As XElement) As Boolean

    Public ParentPath As String
    ''' <summary>
    ''' The first 8 characters of a new GUID, made once per instance. It is never written to or read
    ''' from Xml, so it changes on every load.
    ''' </summary>
    Private _Id As String = Guid.NewGuid().ToString().Substring(0, 8)

    ''' <summary>
    ''' Identifies the id associated with this container.
    ''' </summary>
    ''' <value>Not Settable</value>
    ''' <returns>A unique, randomly generated </returns>
    Public ReadOnly Property Id As String
      Get
        Return _Id
      End Get
    End Property

    ''' <summary>
    ''' Defines the path for the current layout + this entry 
    ''' so the screen can be located in the tree.
    ''' </summary>
    Public ReadOnly Property Path As String
      Get
        ' ParentPath "L" with Id "3f2a9c1b" gives "L\3f2a9c1b". A Nothing ParentPath gives
        ' "\3f2a9c1b".
        Return String.Format("{0}\{1}", ParentPath, Id)
      End Get
    End Property

  End Class

End Namespace
