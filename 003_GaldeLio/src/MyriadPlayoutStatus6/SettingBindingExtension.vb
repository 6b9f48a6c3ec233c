Option Strict On
Option Explicit On

Imports System.Configuration
Imports System.Windows.Data

Namespace MyriadPlayoutStatus6
    'Use this application setting binding rather than {Binding Source={x:Static local:Settings.Default},Path=PropertyName}
    'where local = "clr-namespace:GaldeLio.MyriadPlayoutStatus6" and Settings are referred to in XAML code.
    Public Class SettingBindingExtension
        Inherits Binding

        Public Sub New()
            Initialize()
        End Sub

        Public Sub New(ByVal path As String)
            MyBase.New(path)
            Initialize()
        End Sub

        Private Sub Initialize()
            Me.Source = My.Settings
            Me.Mode = BindingMode.TwoWay
        End Sub
    End Class
End Namespace
