Imports System.Windows.Media

Namespace GaldeLio.Common6.UI
    ''' <summary>The start-up splash screen: shows the product and what the program is doing until loading completes.</summary>
    Partial Public Class SplashScreen
        ''' <summary>What the splash shows.</summary>
        Public Class SplashInfoClass
            ''' <summary>
            ''' Top color of the background gradient.
            ''' </summary>
            Public Property ProductColorHigh As Color = Colors.SteelBlue
            ''' <summary>
            ''' Bottom color of the background gradient.
            ''' </summary>
            Public Property ProductColorLow As Color = Colors.Navy
            Public Property ProduceHeadline As String
            Public Property ProductSubTitle As String
            Public Property ProductName As String
            ''' <summary>
            ''' Drawn only when it is an ImageSource; anything else is ignored.
            ''' </summary>
            Public Property UnderlayLogoImage As Object

            ''' <summary>The names from the program's assembly details.</summary>
            Public Shared Function GetFromVbAssembly(info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo) As SplashInfoClass
                ' Headline and product name both take ProductName; the subtitle takes the
                ' assembly's Title.
                Return New SplashInfoClass With {.ProduceHeadline = info.ProductName, .ProductSubTitle = info.Title, .ProductName = info.ProductName}
            End Function
        End Class

        Public ReadOnly Property Dialog As SplashScreenWindow

        Public Sub New(info As SplashInfoClass)
            ' Created on the calling thread; later calls reach it through its Dispatcher.
            Dialog = New SplashScreenWindow(info)
        End Sub

        Public Property TopMost As Boolean
            Get
                Return Dialog.Topmost
            End Get
            Set(value As Boolean)
                Dialog.Topmost = value
            End Set
        End Property

        Public Sub ShowModernMyriadSplash()
            Dialog.Show()
        End Sub

        Public Sub SetCurrentAction(text As String)
            ' Each action also goes to the debug log, before the window is updated.
            Append("Splash: " & text)
            ' Invoke blocks until the text is set on the window's thread.
            Dialog.Dispatcher.Invoke(Sub() Dialog.ActionText.Text = text)
        End Sub

        ''' <summary>Loading has finished: the splash closes.</summary>
        Public Sub LoadComplete()
            ' Closing ends the splash; a closed WPF window cannot be shown again.
            Close()
        End Sub

        Public Sub Close()
            Dialog.Dispatcher.Invoke(Sub() Dialog.Close())
        End Sub
    End Class
End Namespace
