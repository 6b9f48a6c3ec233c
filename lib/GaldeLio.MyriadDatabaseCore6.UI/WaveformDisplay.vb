Imports System.Windows.Input
Imports System.Windows.Media
Imports GaldeLio.Multimedia6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6.UI
    ''' <summary>
    ''' An audio item's waveform drawn from its peak file. It shows a view of part of the audio,
    ''' which can be zoomed and moved, and a highlighted range that the left mouse button drags
    ''' out. Positions are in samples (frames) of the audio.
    ''' </summary>
    Public Class WaveformDisplay
        Inherits Control

        ''' <summary>
        ''' Both values count samples: the first sample of a range and its length. The same type
        ''' carries view ranges and highlight ranges.
        ''' </summary>
        Public Class SampleRangeChangedEventArgs
            Inherits EventArgs

            Public ReadOnly Property FirstSample As Long
            Public ReadOnly Property NumberSamples As Long

            Public Sub New(firstSample As Long, numberSamples As Long)
                Me.FirstSample = firstSample
                Me.NumberSamples = numberSamples
            End Sub
        End Class

        ''' <summary>
        ''' This event is raised only by SetCurrentView, and only when raiseChanged is True. The
        ''' highlight events come only from a left-button drag, never from SetSelection or the
        ''' PeakFile setter.
        ''' </summary>
        Public Event CurrentViewChangedEvent(sender As WaveformDisplay, e As SampleRangeChangedEventArgs)
        Public Event HighlightChangingStarted(sender As WaveformDisplay, e As SampleRangeChangedEventArgs)
        Public Event HighlightChangedEvent(sender As WaveformDisplay, e As SampleRangeChangedEventArgs)
        Public Event HighlightChangingEnded(sender As WaveformDisplay, e As EventArgs)
        ''' <summary>
        ''' These three events pass on every mouse down, move and up, whatever the button. Each is
        ''' raised before the control decides whether to handle the highlight.
        ''' </summary>
        Public Event CurrentViewMouseDown As MouseButtonEventHandler
        Public Event CurrentViewMouseMove As MouseEventHandler
        Public Event CurrentViewMouseUp As MouseButtonEventHandler

        Public Shared ReadOnly MarkerToolTipsProperty As DependencyProperty =
            DependencyProperty.Register("MarkerToolTips", GetType(Object), GetType(WaveformDisplay))

        ''' <summary>The tool tips of the timing markers, as the editor's view model gives them.</summary>
        Public Property MarkerToolTips As Object
            Get
                Return GetValue(MarkerToolTipsProperty)
            End Get
            Set(value As Object)
                SetValue(MarkerToolTipsProperty, value)
            End Set
        End Property

        Private _PeakFile As PeakFile
        ''' <summary>
        ''' _ViewStart and _ViewLength hold the visible range in samples, and _HighlightStart and
        ''' _HighlightLength hold the highlighted one. _DragAnchor is the sample under the pointer
        ''' when the left button went down, and it stays fixed as the drag's other end moves.
        ''' </summary>
        Private _ViewStart As Long
        Private _ViewLength As Long
        Private _HighlightStart As Long
        Private _HighlightLength As Long
        Private _DragAnchor As Long

        Public Sub New()
            Focusable = True
            ClipToBounds = True
        End Sub

        ''' <summary>The item whose waveform is shown, with its timing markers.</summary>
        Public Property MediaItem As MediaItem

        ''' <summary>The waveform; a new one is shown whole, with nothing highlighted.</summary>
        Public Property PeakFile As PeakFile
            Get
                Return _PeakFile
            End Get
            Set(value As PeakFile)
                _PeakFile = value
                _HighlightStart = 0
                _HighlightLength = 0
                ' Resetting the view also raises CurrentViewChangedEvent. When the value is
                ' Nothing, TotalSamples is 0, so the view becomes 0 long and nothing is drawn.
                SetCurrentView(0, TotalSamples, True)
            End Set
        End Property

        Private ReadOnly Property TotalSamples As Long
            Get
                Return If(_PeakFile Is Nothing, 0, _PeakFile.CurrentHeader.AudioNumberSamples)
            End Get
        End Property

        Private Function ToTime(samples As Long) As TimeSpan
            ' A rate of zero or less gives zero instead of dividing by it; for example 441000
            ' samples at 44100 Hz give 10 seconds.
            If _PeakFile Is Nothing OrElse _PeakFile.CurrentHeader.SampleRate <= 0 Then Return TimeSpan.Zero
            Return TimeSpan.FromSeconds(samples / _PeakFile.CurrentHeader.SampleRate)
        End Function

        Private Function ToSamples(time As TimeSpan) As Long
            If _PeakFile Is Nothing Then Return 0
            ' CLng rounds to the nearest sample; for example 1.5 s at 44100 Hz gives 66150
            ' samples.
            Return CLng(time.TotalSeconds * _PeakFile.CurrentHeader.SampleRate)
        End Function

        Public ReadOnly Property CurrentViewStart As TimeSpan
            Get
                Return ToTime(_ViewStart)
            End Get
        End Property

        Public ReadOnly Property CurrentViewLength As TimeSpan
            Get
                Return ToTime(_ViewLength)
            End Get
        End Property

        Public ReadOnly Property HighlightStartTime As TimeSpan
            Get
                Return ToTime(_HighlightStart)
            End Get
        End Property

        Public ReadOnly Property HighlightLength As TimeSpan
            Get
                Return ToTime(_HighlightLength)
            End Get
        End Property

        ''' <summary>The view is never shorter than 64 peaks (or the whole audio).</summary>
        Private ReadOnly Property MinimumViewLength As Long
            Get
                ' SamplesPerPeak is widened to Long before it is multiplied; with 256 samples per
                ' peak the minimum view is 16384 samples.
                Return If(_PeakFile Is Nothing, 0, CLng(_PeakFile.CurrentHeader.SamplesPerPeak) * 64)
            End Get
        End Property

        Public ReadOnly Property CanZoomIn As Boolean
            Get
                ' Zooming in is possible while the view is longer than the minimum, and zooming
                ' out while it is shorter than the whole audio.
                Return _ViewLength > MinimumViewLength
            End Get
        End Property

        Public ReadOnly Property CanZoomOut As Boolean
            Get
                Return _ViewLength < TotalSamples
            End Get
        End Property

        ''' <summary>Shows length samples from startSample, kept inside the audio.</summary>
        Public Sub SetCurrentView(startSample As Long, length As Long, raiseChanged As Boolean)
            ' The length is first raised to the minimum and then capped at the whole audio, so
            ' audio shorter than the minimum is shown whole. The start is then pulled back so the
            ' view ends inside the audio. For example, with 100000 samples in total and a minimum
            ' of 16384, a request of (95000, 10000) shows 16384 samples from 83616.
            length = Math.Min(Math.Max(length, MinimumViewLength), TotalSamples)
            _ViewStart = Math.Max(0, Math.Min(startSample, TotalSamples - length))
            _ViewLength = length
            InvalidateVisual()
            If raiseChanged Then RaiseEvent CurrentViewChangedEvent(Me, New SampleRangeChangedEventArgs(_ViewStart, _ViewLength))
        End Sub

        Public Sub SetCurrentView(start As TimeSpan, length As TimeSpan, raiseChanged As Boolean)
            SetCurrentView(ToSamples(start), ToSamples(length), raiseChanged)
        End Sub

        Public Sub ZoomIn(raiseChanged As Boolean)
            ' Halving the length and moving the start on by a quarter keeps the centre; for
            ' example a start of 1000 and length of 8000 become 3000 and 4000, both centred on
            ' 5000. The minimum length in SetCurrentView still applies.
            SetCurrentView(_ViewStart + _ViewLength \ 4, _ViewLength \ 2, raiseChanged)
        End Sub

        Public Sub ZoomOut(raiseChanged As Boolean)
            ' Doubling the length and moving the start back by half keeps the centre, unless the
            ' view is clamped at either end of the audio.
            SetCurrentView(_ViewStart - _ViewLength \ 2, _ViewLength * 2, raiseChanged)
        End Sub

        Public Sub ZoomToSelection(raiseChanged As Boolean)
            ' An empty highlight leaves the view as it is.
            If _HighlightLength > 0 Then SetCurrentView(_HighlightStart, _HighlightLength, raiseChanged)
        End Sub

        ''' <summary>Centres the view, at its zoom, on the start of the highlight.</summary>
        Public Sub ZoomToSelectionStart(raiseChanged As Boolean)
            SetCurrentView(_HighlightStart - _ViewLength \ 2, _ViewLength, raiseChanged)
        End Sub

        Public Sub ZoomToSelectionEnd(raiseChanged As Boolean)
            ' The view is centred on the highlight's end, at its current zoom.
            SetCurrentView(_HighlightStart + _HighlightLength - _ViewLength \ 2, _ViewLength, raiseChanged)
        End Sub

        ''' <summary>Highlights length from startTime, kept inside the audio.</summary>
        Public Sub SetSelection(startTime As TimeSpan, length As TimeSpan)
            ' The highlight is clamped into the audio, with its length cut to what remains after
            ' its start. No highlight event is raised.
            _HighlightStart = Math.Max(0, Math.Min(ToSamples(startTime), TotalSamples))
            _HighlightLength = Math.Max(0, Math.Min(ToSamples(length), TotalSamples - _HighlightStart))
            InvalidateVisual()
        End Sub

        ''' <summary>Draws the waveform again; nothing is reported either way.</summary>
        Public Sub UpdateDisplay(silentMode As Boolean)
            InvalidateVisual()
        End Sub

        Private Function SampleAt(x As Double) As Long
            ' The pixel is mapped linearly into the view; for example, with a width of 500, a view
            ' start of 1000 and a length of 10000, x = 250 gives sample 6000.
            If ActualWidth <= 0 Then Return _ViewStart
            Return Math.Max(0, Math.Min(TotalSamples, _ViewStart + CLng(x / ActualWidth * _ViewLength)))
        End Function

        Protected Overrides Sub OnMouseDown(e As MouseButtonEventArgs)
            MyBase.OnMouseDown(e)
            RaiseEvent CurrentViewMouseDown(Me, e)
            ' Only a single left click on a loaded waveform starts a new highlight. Other buttons
            ' and double clicks are passed on only through CurrentViewMouseDown.
            If e.ChangedButton <> MouseButton.Left OrElse _PeakFile Is Nothing OrElse e.ClickCount > 1 Then Return
            ' Capturing the mouse means moves outside the control keep updating the highlight and
            ' the button's release still ends the drag.
            CaptureMouse()
            _DragAnchor = SampleAt(e.GetPosition(Me).X)
            _HighlightStart = _DragAnchor
            _HighlightLength = 0
            InvalidateVisual()
            RaiseEvent HighlightChangingStarted(Me, New SampleRangeChangedEventArgs(_HighlightStart, 0))
            RaiseEvent HighlightChangedEvent(Me, New SampleRangeChangedEventArgs(_HighlightStart, 0))
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            RaiseEvent CurrentViewMouseMove(Me, e)
            If Not IsMouseCaptured OrElse e.LeftButton <> MouseButtonState.Pressed Then Return
            Dim sample = SampleAt(e.GetPosition(Me).X)
            ' The highlight spans from the anchor to the pointer on either side; for example, an
            ' anchor of 6000 and a pointer at 4000 give a start of 4000 and a length of 2000.
            _HighlightStart = Math.Min(_DragAnchor, sample)
            _HighlightLength = Math.Abs(sample - _DragAnchor)
            InvalidateVisual()
            RaiseEvent HighlightChangedEvent(Me, New SampleRangeChangedEventArgs(_HighlightStart, _HighlightLength))
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseButtonEventArgs)
            MyBase.OnMouseUp(e)
            RaiseEvent CurrentViewMouseUp(Me, e)
            ' Only a drag this control started, which holds the capture, is ended and reported.
            If e.ChangedButton <> MouseButton.Left OrElse Not IsMouseCaptured Then Return
            ReleaseMouseCapture()
            RaiseEvent HighlightChangingEnded(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The highlight, then per pixel column the loudest peak of the samples it covers, over all channels, then the item's timing markers.</summary>
        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            Dim width = ActualWidth, height = ActualHeight
            ' The background is painted even when there is no waveform to draw.
            drawingContext.DrawRectangle(If(Background, Brushes.Black), Nothing, New Rect(0, 0, width, height))
            If _PeakFile Is Nothing OrElse _ViewLength <= 0 OrElse width <= 0 Then Return
            If _HighlightLength > 0 Then
                ' Part of the highlight may lie outside the control when it extends beyond the
                ' view; it is drawn at least one pixel wide.
                Dim left = (_HighlightStart - _ViewStart) / _ViewLength * width
                drawingContext.DrawRectangle(Brushes.SteelBlue, Nothing, New Rect(left, 0, Math.Max(1, _HighlightLength / _ViewLength * width), height))
            End If
            Dim peaks = _PeakFile.Peaks
            Dim samplesPerPeak = _PeakFile.CurrentHeader.SamplesPerPeak
            Dim pen As New Pen(If(Foreground, Brushes.LimeGreen), 1)
            For x As Integer = 0 To CInt(width) - 1
                ' Each pixel column covers the peak blocks of its share of the view. For example,
                ' with a view of 102400 samples starting at 0, a width of 100 and 256 samples per
                ' peak, column 0 covers blocks 0 to 3. lastBlock is never below firstBlock and
                ' never beyond the last row of Peaks.
                Dim firstBlock = CInt((_ViewStart + _ViewLength * x / width) / samplesPerPeak)
                Dim lastBlock = Math.Min(peaks.GetLength(0) - 1, Math.Max(firstBlock, CInt((_ViewStart + _ViewLength * (x + 1) / width) / samplesPerPeak) - 1))
                Dim loudest As Integer = 0
                For block = firstBlock To lastBlock
                    ' Peaks is indexed by block, then by channel, so the loudest value across all
                    ' channels sets the column.
                    For channel = 0 To peaks.GetLength(1) - 1
                        loudest = Math.Max(loudest, peaks(block, channel))
                    Next
                Next
                ' The peak is scaled against Short.MaxValue to half the height on each side of the
                ' middle; for example, 16384 on a height of 200 gives about 50 pixels up and 50
                ' down.
                Dim half = loudest / Short.MaxValue * height / 2
                ' The line is drawn at the pixel centre, x + 0.5, so a 1-pixel line covers one
                ' column instead of being spread over two.
                drawingContext.DrawLine(pen, New Point(x + 0.5, height / 2 - half), New Point(x + 0.5, height / 2 + half))
            Next
            Dim markers = MediaItem?.Markers
            If markers Is Nothing Then Return
            Dim markerPen As New Pen(Brushes.Gold, 1)
            For Each marker In markers
                ' Each marker time is turned into samples and then into a pixel; markers outside
                ' the view are not drawn.
                Dim x = (ToSamples(marker.Position) - _ViewStart) / _ViewLength * width
                If x >= 0 AndAlso x <= width Then drawingContext.DrawLine(markerPen, New Point(x, 0), New Point(x, height))
            Next
        End Sub
    End Class
End Namespace
