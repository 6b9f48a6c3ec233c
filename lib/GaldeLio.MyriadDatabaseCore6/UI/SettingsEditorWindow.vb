Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.MyriadDatabaseCore6.UI
    ''' <summary>A dialog that edits the plain values (True/False, numbers, texts, choices) of settings objects, one group per object.</summary>
    Public Class SettingsEditorWindow
        Inherits Window

        ''' <summary>
        ''' One action per editor. They run only when OK is clicked, so cancelling or closing leaves
        ''' the settings objects unchanged.
        ''' </summary>
        Private ReadOnly _Apply As New List(Of Action)

        Public Sub New(owner As FrameworkElement, title As String, groups As IEnumerable(Of KeyValuePair(Of String, Object)))
            Me.Title = title
            ' The dialog is owned by the window that contains owner, or by no window.
            Me.Owner = If(owner Is Nothing, Nothing, Window.GetWindow(owner))
            Width = 520
            Height = 640
            Dim panel As New StackPanel With {.Margin = New Thickness(12)}
            ' Groups whose value is Nothing are skipped; each other group's key becomes a bold
            ' heading.
            For Each group In groups.Where(Function(g) g.Value IsNot Nothing)
                panel.Children.Add(New TextBlock With {.Text = group.Key, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 8, 0, 4)})
                ' Only public, readable, writable, non-indexed instance properties are offered. A
                ' property whose type AddEditor doesn't handle gets no editor.
                For Each p In group.Value.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(x) x.CanRead AndAlso x.CanWrite AndAlso x.GetIndexParameters.Length = 0)
                    AddEditor(panel, group.Value, p)
                Next
            Next
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .Margin = New Thickness(0, 12, 0, 0)}
            AddHandler ok.Click, Sub()
                                     ' Runs every editor's action in the order the editors were
                                     ' added, then closes with True.
                                     _Apply.ForEach(Sub(a) a())
                                     DialogResult = True
                                 End Sub
            panel.Children.Add(ok)
            ' The panel scrolls, because its content can be taller than the 640-pixel window.
            Content = New ScrollViewer With {.Content = panel}
        End Sub

        Private Sub AddEditor(panel As StackPanel, target As Object, p As PropertyInfo)
            Dim type = p.PropertyType
            ' CheckBox.IsChecked is nullable, so comparing it with True turns an unset state into
            ' False.
            If type Is GetType(Boolean) Then
                Dim box As New CheckBox With {.Content = p.Name, .IsChecked = CBool(p.GetValue(target))}
                _Apply.Add(Sub() p.SetValue(target, box.IsChecked = True))
                panel.Children.Add(box)
            ElseIf type.IsEnum Then
                ' The combo lists every value of the enum, and the boxed selection is written back
                ' as it is.
                Dim box As New ComboBox With {.ItemsSource = [Enum].GetValues(type), .SelectedItem = p.GetValue(target)}
                _Apply.Add(Sub() p.SetValue(target, box.SelectedItem))
                panel.Children.Add(New TextBlock With {.Text = p.Name})
                panel.Children.Add(box)
            ElseIf type Is GetType(String) OrElse type.IsPrimitive OrElse type Is GetType(TimeSpan) OrElse type Is GetType(Decimal) Then
                ' Strings, primitives, TimeSpan and Decimal go through the type's converter with
                ' the invariant culture, so a Double of 1.5 shows as "1.5" whatever the user's
                ' culture.
                Dim converter = ComponentModel.TypeDescriptor.GetConverter(type)
                Dim box As New TextBox With {.Text = converter.ConvertToInvariantString(p.GetValue(target))}
                _Apply.Add(Sub()
                               Try
                                   ' Text that can't be parsed raises a FormatException, either
                                   ' directly or wrapped inside another exception. It is ignored
                                   ' and the property keeps its old value; any other exception
                                   ' passes on.
                                   p.SetValue(target, converter.ConvertFromInvariantString(box.Text))
                               Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex.InnerException Is FormatException
                               End Try
                           End Sub)
                ' The label goes above its box.
                panel.Children.Add(New TextBlock With {.Text = p.Name})
                panel.Children.Add(box)
            End If
        End Sub
    End Class
End Namespace
