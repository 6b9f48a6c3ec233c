Imports GaldeLio.MyriadPlayoutCore6

Namespace Layouts

  ''' <summary>
  ''' Describes one saved layout entry as offered for selection. It holds the file name, where the
  ''' layout came from, a display name and an aspect ratio, but no screens, containers or tiles.
  ''' </summary>
  Public Class LayoutInfo

#Region "Enums"

    ''' <summary>
    ''' An enumeration identifying the type of layout it is.
    ''' </summary>
    Public Enum LayoutTypeEnum
      ''' <summary>
      ''' Unknown location/type.
      ''' </summary>
      Unknown = 0

      ''' <summary>
      ''' The layout is a personal layout (from User->Playout->Layout).
      ''' </summary>
      Personal = 1

      ''' <summary>
      ''' The Layout is a shared layout (from GlobalSettings->Playout->Layout)
      ''' </summary>
      [Shared] = 2

      ''' <summary>
      ''' The layout is a local layout (within some Windows folder somewhere on the local filesystem).
      ''' </summary>
      Local = 8
    End Enum

#End Region

#Region "Properties"

    Public Property Filename As String

    ''' <summary>
    ''' The enum values are 0, 1, 2 and 8, which are not consecutive, so don't use them as indexes.
    ''' </summary>
    Public Property LayoutType As LayoutInfo.LayoutTypeEnum

    ''' <summary>
    ''' A suitable name for the layout.
    ''' </summary>
    ''' <returns>A suitable name for the layout.</returns>
    Public Property Header As String

    ''' <summary>
    ''' Use whatever system is needed/appropriate to work out a suitable Aspect Ratio to prompt for when the
    ''' Layout entry is being loaded.
    ''' </summary>
    ''' <returns>Whether the Screen is Widescreen, Standard definition, etc.</returns>
    Public Property SuggestedAspectRatio As PlayoutCoreShared.ScreenAspectRatioEnum

#End Region

    ''' <summary>
    ''' Returns a string representation of the object
    ''' </summary>
    ''' <returns>A string that represents the object.</returns>
    Public Overrides Function ToString() As String
      ' Header "Studio" with Filename "a.xml" gives 'Studio' (a.xml). A Nothing value shows as
      ' empty text.
      Return String.Format("'{0}' ({1})", Header, Filename)
    End Function

  End Class

End Namespace
