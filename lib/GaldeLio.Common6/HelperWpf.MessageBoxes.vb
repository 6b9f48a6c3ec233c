Imports System.Windows
Imports System.Windows.Media

Namespace GaldeLio.Common6
    Partial Public Module HelperWpf
        ''' <summary>A message box kept above every other window, even without an owner.</summary>
        Public NotInheritable Class TopMostMessageBox
            ''' <summary>
            ''' Only the shared Show is used, so the class is never created.
            ''' </summary>
            Private Sub New()
            End Sub

            Public Shared Function Show(message As String, caption As String, buttons As MessageBoxButton, image As MessageBoxImage, Optional defaultResult As MessageBoxResult = MessageBoxResult.None) As MessageBoxResult
                ' The owner is Topmost, so a box it owns stays above other windows. At zero size,
                ' with no border and placed at -10000, it is never seen, and it has no taskbar
                ' button.
                Dim owner As New Window With {.Topmost = True, .ShowInTaskbar = False, .WindowStyle = WindowStyle.None, .Width = 0, .Height = 0, .Left = -10000, .Top = -10000}
                Try
                    ' The owner is shown first so that it has a window handle the message box can
                    ' be owned by.
                    owner.Show()
                    Return MessageBox.Show(owner, message, caption, buttons, image, defaultResult)
                Finally
                    ' Closing in Finally removes the hidden owner whether the box returns or
                    ' throws.
                    owner.Close()
                End Try
            End Function
        End Class

        ''' <summary>Sets colour from an OLE colour (0x00BBGGRR) as stored by older programs.</summary>
        Public Sub SetToOaColor(ByRef colour As Color, oleColour As Integer)
            ' Red is the low byte, green the next and blue the third. For &H336699 that gives R
            ' &H99, G &H66 and B &H33. The top byte is ignored, and FromRgb makes the colour
            ' opaque.
            colour = Color.FromRgb(CByte(oleColour And &HFF), CByte((oleColour >> 8) And &HFF), CByte((oleColour >> 16) And &HFF))
        End Sub
    End Module
End Namespace
