Imports System.IO

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>A window that shows a text (a live read script), under the title of the file it came from.</summary>
    Public Class SimpleHtmlWindow
        Inherits Window

        Private ReadOnly _Text As New TextBox With {.IsReadOnly = True, .TextWrapping = TextWrapping.Wrap}

        Public Property FileTitle As String

        Sub New()
            Content = _Text
        End Sub

        Public Sub SetText(text As String)
            _Text.Text = text
        End Sub

        ''' <summary>Shows the file's text; False when it can't be read.</summary>
        Public Function LoadFromFile(fileName As String) As Boolean
            Try
                SetText(File.ReadAllText(fileName))
                FileTitle = Path.GetFileNameWithoutExtension(fileName)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
