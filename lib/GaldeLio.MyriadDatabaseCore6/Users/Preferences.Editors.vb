Imports System.Windows

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class Preferences
        Public Property SegEdit As New SegueEditorPreferences
        Public Property ScheduleEdit As New ScheduleEditPreferences
        Public Property QuickRecorder As New QuickRecorderPreferences

        ''' <summary>Writes a summary of the preferences to the metrics.</summary>
        Public Sub SendPreferenceMetrics()
            Append($"Metrics Preferences theme={General.PlayoutTheme} largeFonts={Layout.ShowLargeFonts} layouts={Layout.SelectedLayoutNames.Count}", DebugMode.Trace)
        End Sub
    End Class

    ''' <summary>A user's choices for the segue editor: where its window was last.</summary>
    Public Class SegueEditorPreferences
        Public Property LastSegueEditorWindowPosition As Rect
    End Class

    ''' <summary>A user's choices for the schedule editors: where the clock editor window was last.</summary>
    Public Class ScheduleEditPreferences
        Public Property ClockEditorWindowLastPosition As Rect
    End Class

    ''' <summary>A user's choices for the quick recorder's processing of new recordings.</summary>
    Public Class QuickRecorderPreferences
        Public Property AutoTopRecordings As Boolean
        Public Property AutoTopRecordingsThresholdDb As Single = -40
        Public Property AutoTailRecordings As Boolean
        Public Property AutoTailRecordingsThresholdDb As Single = -40
        Public Property CompandRecordings As Boolean
        Public Property NormaliseRecordings As Boolean
        Public Property AutoExtroRecordings As Boolean
    End Class
End Namespace
