Imports System.Windows
Imports System.Windows.Controls
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace GaldeLio.MyriadPlayoutCore6.UI
    Partial Public NotInheritable Class PlayoutCoreUIShared
        ''' <summary>Shows the commands the command processor takes, one "Area.Verb" a line, in a window of their own.</summary>
        Public Shared Sub DisplayAvailableMacroCommands(sharedSettings As SharedSettings)
            ' The lines keep the order GetAvailableMacroCommands builds. The box is read-only, so
            ' the list can be selected and copied but not edited, and a fixed-width font keeps the
            ' names aligned.
            Dim list As New TextBox With {.Text = String.Join(Environment.NewLine, GetAvailableMacroCommands()), .IsReadOnly = True,
                                          .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .FontFamily = New Media.FontFamily("Consolas")}
            ' The ?. lets Nothing settings still give a title, with empty brackets: "Commands ()".
            Dim window As New Window With {.Title = $"Commands ({sharedSettings?.ProfileName})", .Width = 420, .Height = 640, .Content = list,
                                           .WindowStartupLocation = WindowStartupLocation.CenterScreen}
            ' Show rather than ShowDialog, so the caller goes on at once and the window stays open
            ' beside the program.
            window.Show()
        End Sub

        ''' <summary>Each area's verbs (its ProcessorBase.*CommandTypeEnum), as "Area.Verb".</summary>
        Private Shared Function GetAvailableMacroCommands() As List(Of String)
            Dim commands As New List(Of String)
            For Each area As AreaEnum In [Enum].GetValues(GetType(AreaEnum))
                ' The verb enum is found by its name. For an area value X, the public nested type
                ' ProcessorBase.XCommandTypeEnum is looked up, and an area without such a type
                ' adds no lines.
                Dim verbs = GetType(ProcessorBase).GetNestedType($"{area}CommandTypeEnum")
                If verbs Is Nothing Then Continue For
                ' Enum.GetNames gives the verbs in their value order, and each becomes one
                ' "Area.Verb" line.
                commands.AddRange([Enum].GetNames(verbs).Select(Function(verb) $"{area}.{verb}"))
            Next
            Return commands
        End Function
    End Class
End Namespace
