Imports System.ComponentModel

Namespace GaldeLio.Multimedia6
    ''' <summary>
    ''' Copies and scans audio files, telling its owner as each copy (add) or scan starts, how far
    ''' it has gone (the owner may cancel either), and when a copy has ended.
    ''' </summary>
    Public MustInherit Class CopyAudioFileBase
        Implements IDisposable

        ''' <summary>How far a copy or scan has gone, in percent; setting Cancel stops it.</summary>
        Public Class ProgressCancelEventArgs
            Inherits CancelEventArgs

            Public ReadOnly Property ProgressPercentage As Double

            Public Sub New(progressPercentage As Double)
                Me.ProgressPercentage = progressPercentage
            End Sub
        End Class

        Public Event AddAudioStartEvent(sender As Object, e As CancelEventArgs)
        Public Event AddAudioProgressEvent(sender As Object, e As ProgressCancelEventArgs)
        Public Event AddAudioEndEvent()
        Public Event ScanAudioStartEvent(sender As Object, e As CancelEventArgs)
        Public Event ScanAudioProgressEvent(sender As Object, e As ProgressCancelEventArgs)

        ''' <summary>What is being copied or scanned, as the progress shows it.</summary>
        Public Property CopyDescription As String = ""

        ''' <summary>Tells of a copy starting; False when the owner cancels it.</summary>
        Protected Function OnAddAudioStart() As Boolean
            Dim e As New CancelEventArgs
            RaiseEvent AddAudioStartEvent(Me, e)
            Return Not e.Cancel
        End Function

        ''' <summary>Tells how far a copy has gone; False when the owner cancels it.</summary>
        Protected Function OnAddAudioProgress(progressPercentage As Double) As Boolean
            Dim e As New ProgressCancelEventArgs(progressPercentage)
            RaiseEvent AddAudioProgressEvent(Me, e)
            Return Not e.Cancel
        End Function

        Protected Sub OnAddAudioEnd()
            RaiseEvent AddAudioEndEvent()
        End Sub

        ''' <summary>Tells of a scan starting; False when the owner cancels it.</summary>
        Protected Function OnScanAudioStart() As Boolean
            Dim e As New CancelEventArgs
            RaiseEvent ScanAudioStartEvent(Me, e)
            Return Not e.Cancel
        End Function

        ''' <summary>Tells how far a scan has gone; False when the owner cancels it.</summary>
        Protected Function OnScanAudioProgress(progressPercentage As Double) As Boolean
            Dim e As New ProgressCancelEventArgs(progressPercentage)
            RaiseEvent ScanAudioProgressEvent(Me, e)
            Return Not e.Cancel
        End Function

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
