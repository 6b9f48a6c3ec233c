Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    Partial Public NotInheritable Class PlayoutCoreUIShared
        ''' <summary>Shows the commands the command processor takes, one "Area.Command" a line (e.g. "Players.Play").</summary>
        Public Shared Sub DisplayAvailableMacroCommands(sharedSettings As SharedSettings)
            Dim commands = GetType(ProcessorBase).GetNestedTypes.Where(Function(t) t.IsEnum AndAlso t.Name.EndsWith("CommandTypeEnum")).
                SelectMany(Function(t) [Enum].GetNames(t).Select(Function(name) $"{t.Name.Substring(0, t.Name.Length - "CommandTypeEnum".Length)}.{name}")).OrderBy(Function(c) c)
            Dim list As New TextBox With {.Text = String.Join(Environment.NewLine, commands), .IsReadOnly = True, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
            Dim window As New Window With {.Title = "Commands", .Width = 400, .Height = 600, .Content = list, .Owner = Application.Current?.MainWindow}
            window.Show()
        End Sub
    End Class
End Namespace
