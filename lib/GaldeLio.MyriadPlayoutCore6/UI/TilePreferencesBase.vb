Imports System.Runtime.Serialization

Namespace GaldeLio.MyriadPlayoutCore6
    ''' <summary>
    ''' What a user has set on one tile or window (kept per user, in the layout's or the program's
    ''' preferences file). The kinds below are the ones a file may hold.
    ''' </summary>
    <KnownType(GetType(LogTilePreferences)), KnownType(GetType(LogWindowPreferences)),
     KnownType(GetType(MediaGridTilePreferences)), KnownType(GetType(MediaLibraryTilePreferences))>
    Public MustInherit Class TilePreferencesBase
        Inherits PreferencesBase

        ''' <summary>Adds each setting to the usage metrics: numbers and switches (1/0) as numbers, the rest as text.</summary>
        Public Overridable Sub GetPreferenceMetrics(strings As Dictionary(Of String, String), numbers As Dictionary(Of String, Double))
            For Each p In Me.GetType().GetProperties()
                If Not p.CanRead OrElse p.GetIndexParameters().Length > 0 Then Continue For
                Dim value = p.GetValue(Me)
                If TypeOf value Is Boolean Then
                    numbers(p.Name) = If(CBool(value), 1, 0)
                ElseIf TypeOf value Is Integer OrElse TypeOf value Is Double OrElse TypeOf value Is Long OrElse TypeOf value Is Single Then
                    numbers(p.Name) = Convert.ToDouble(value)
                Else
                    strings(p.Name) = If(value?.ToString(), "")
                End If
            Next
        End Sub
    End Class

    ''' <summary>Tile and window preferences by key (tile type, or window.view name).</summary>
    Public Class TilePreferencesDictionary
        Inherits Dictionary(Of String, TilePreferencesBase)
    End Class

    ''' <summary>The log tile's preferences.</summary>
    Public Class LogTilePreferences
        Inherits TilePreferencesBase
    End Class

    ''' <summary>The log window's preferences: where it last stood.</summary>
    Public Class LogWindowPreferences
        Inherits TilePreferencesBase

        Public Property LastPosition As System.Windows.Rect
    End Class

    ''' <summary>The media grid window's preferences.</summary>
    Public Class MediaGridTilePreferences
        Inherits TilePreferencesBase
    End Class

    ''' <summary>The media library view's preferences (report and replicate windows).</summary>
    Public Class MediaLibraryTilePreferences
        Inherits TilePreferencesBase

        Public Property AutoShowSmartInfo As Boolean
    End Class
End Namespace
