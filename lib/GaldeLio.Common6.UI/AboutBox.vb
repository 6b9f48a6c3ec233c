Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input

Namespace GaldeLio.Common6.UI
    ''' <summary>The About box: the program's title, version and copyright.</summary>
    Public NotInheritable Class AboutBox
        ''' <summary>
        ''' A private constructor: the box is shown only through DisplayCommand.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Shows the About box; the parameter is the owner window.</summary>
        Public Shared ReadOnly Property DisplayCommand As ICommand = New Prism.Commands.DelegateCommand(Of Object)(AddressOf Display)

        Private Shared Sub Display(owner As Object)
            ' The entry assembly is the running program; when there is none, this library's own
            ' assembly is used instead.
            Dim program = If(Assembly.GetEntryAssembly, Assembly.GetExecutingAssembly)
            Dim version = program.GetCustomAttribute(Of AssemblyInformationalVersionAttribute)?.InformationalVersion
            Dim copyright = program.GetCustomAttribute(Of AssemblyCopyrightAttribute)?.Copyright
            Dim text = $"{GetApplicationTitle()}{Environment.NewLine}Version {If(version, program.GetName.Version.ToString)}{Environment.NewLine}{copyright}"
            ' The command parameter is used as the owner only when it is a Window; anything else,
            ' Nothing included, gives an unowned message box.
            Dim window = TryCast(owner, Window)
            If window Is Nothing Then
                MessageBox.Show(text, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show(window, text, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Sub
    End Class
End Namespace
