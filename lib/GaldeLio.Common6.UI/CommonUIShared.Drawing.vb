Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading

Namespace GaldeLio.Common6.UI
    Partial Public Module CommonUIShared
        ''' <summary>Lets the element draw itself now, before the work that follows on the UI thread.</summary>
        Public Sub Refresh(element As UIElement)
            element?.Dispatcher.Invoke(DispatcherPriority.Render, New Action(Sub()
                                                                              End Sub))
        End Sub

        ''' <summary>A colour as a Windows (OLE) colour value: red in the low byte, then green, then blue.</summary>
        Public Function ToRgb(color As Color) As Integer
            Return color.R Or (CInt(color.G) << 8) Or (CInt(color.B) << 16)
        End Function

        ''' <summary>A colour as a value with blue in the low byte, then green, then red.</summary>
        Public Function ToRgbReversed(color As Color) As Integer
            Return color.B Or (CInt(color.G) << 8) Or (CInt(color.R) << 16)
        End Function
    End Module
End Namespace
