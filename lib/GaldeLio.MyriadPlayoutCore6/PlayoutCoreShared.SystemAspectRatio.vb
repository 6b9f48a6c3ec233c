Namespace GaldeLio.MyriadPlayoutCore6
    Partial Public Class PlayoutCoreShared
        ''' <summary>
        ''' The shape of the screens a layout is shown on, from the first one used: 4x3 up to a width
        ''' of 1.5 heights, else Normal; Triple with three screens or more, Touch when a touch device
        ''' is there.
        ''' </summary>
        Public Shared Function GetSystemAspectRatio(firstScreenNumber As Integer, numberScreens As Integer) As ScreenAspectRatioEnum
            Dim screens = System.Windows.Forms.Screen.AllScreens
            Dim screen = screens(Math.Min(Math.Max(firstScreenNumber, 0), screens.Length - 1))
            Dim result = If(screen.Bounds.Width <= screen.Bounds.Height * 1.5, ScreenAspectRatioEnum.r4x3, ScreenAspectRatioEnum.Normal)
            If Math.Min(numberScreens, screens.Length) >= 3 Then result = result Or ScreenAspectRatioEnum.Triple
            If System.Windows.Input.Tablet.TabletDevices.Count > 0 Then result = result Or ScreenAspectRatioEnum.Touch
            Return result
        End Function
    End Class
End Namespace
