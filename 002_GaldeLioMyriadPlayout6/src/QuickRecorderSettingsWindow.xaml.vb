' A modal dialog for editing a quick recorder's automatic processing settings (top and tail
' trimming with thresholds, normalising, companding and the extro flag). DisplaySettings copies
' the caller's values into a private working object, shows the window, and copies the edits back
' only when OK ends the dialog. Clicks on OK and Cancel are also reported to a window watcher.
Imports System.Windows.Markup
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls

Public Class QuickRecorderSettingsWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Declared As Object, so the UserClickedOk and UserClickedCancel calls below are resolved
    ''' late, at run time.
    ''' </summary>
    Private ReadOnly _WindowWatcher As Object = New Common6.Metrics.WindowWatcher(Me)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Working copy that the dialog edits; the caller's object stays unchanged until OK is
    ''' confirmed.
    ''' </summary>
    Private _Params As New QuickRecorderView.AutoProcessParams

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        _WindowWatcher.UserClickedOk()
        ' Setting DialogResult to True closes the modal window and makes ShowDialog return True,
        ' which triggers the copy-back in DisplaySettings.
        Me.DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        _WindowWatcher.UserClickedCancel()
    End Sub

    Public ReadOnly Property Params() As QuickRecorderView.AutoProcessParams
        Get
            Return _Params
        End Get
    End Property

    ''' <summary>
    ''' Returns False without showing anything when currentParams is Nothing; otherwise returns True
    ''' only after OK.
    ''' </summary>
    Public Function DisplaySettings(centerOverElement As FrameworkElement, ByVal currentParams As QuickRecorderView.AutoProcessParams) As Boolean
        If currentParams Is Nothing Then Return False

        With Me.Params
            .AutoTop = currentParams.AutoTop
            .AutoTopThresholdDb = currentParams.AutoTopThresholdDb
            .AutoTail = currentParams.AutoTail
            .AutoTailThresholdDb = currentParams.AutoTailThresholdDb
            .Normalise = currentParams.Normalise
            .NormaliseLeveldB = currentParams.NormaliseLeveldB
            .Compand = currentParams.Compand
            .AutoExtro = currentParams.AutoExtro

            If centerOverElement IsNot Nothing Then
                HelperWpf.CenterOverElement(Me, centerOverElement)
            End If

            ' ShowDialog returns a nullable Boolean, and both False and Nothing take the Else
            ' branch, so any close other than OK discards the edits.
            If ShowDialog() Then
                currentParams.AutoTop = .AutoTop
                currentParams.AutoTopThresholdDb = .AutoTopThresholdDb
                currentParams.AutoTail = .AutoTail
                currentParams.AutoTailThresholdDb = .AutoTailThresholdDb
                currentParams.Normalise = .Normalise
                currentParams.NormaliseLeveldB = .NormaliseLeveldB
                currentParams.Compand = .Compand
                currentParams.AutoExtro = .AutoExtro
                Me.Close()
                Return True
            Else
                Me.Close()
                Return False
            End If
        End With
    End Function

    Private Sub CheckBox_Checked(sender As Object, e As RoutedEventArgs)
    End Sub

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)
        ' Runs after the base call, once the window handle exists, and only under the dark theme.
        If Common6.UI.TelerikMethods.Current.IsDarkTheme Then
            Common6.UI.BackgroundColourManager.HookWindowForBackground(Me)
        End If
    End Sub
End Class
