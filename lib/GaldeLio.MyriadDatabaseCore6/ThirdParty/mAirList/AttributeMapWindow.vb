Imports System.Windows
Imports System.Windows.Controls

Namespace GaldeLio.MyriadDatabaseCore6.ThirdParty.mAirList
    ''' <summary>
    ''' Edits where each mAirList value is imported to: nothing, a media field or a station
    ''' attribute. OK is taken only when the validation passes.
    ''' </summary>
    Public Class AttributeMapWindow
        Inherits Window

        ''' <summary>
        ''' Rows write the user's choices straight into these mappings as they are made. The caller
        ''' uses DialogResult to tell OK from Cancel.
        ''' </summary>
        Private ReadOnly _Mappings As AttributeMappingCollection
        ''' <summary>
        ''' Called with markMappings and showMessage both True. Its shape matches
        ''' mAirListDatabase.ValidateMappingsAsync.
        ''' </summary>
        Private ReadOnly _Validate As Func(Of AttributeMappingCollection, Boolean, Boolean, Task(Of Boolean))

        Public Sub New(mappings As AttributeMappingCollection, validate As Func(Of AttributeMappingCollection, Boolean, Boolean, Task(Of Boolean)))
            _Mappings = mappings
            _Validate = validate
            Width = 640
            Height = 480
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            Dim rows As New StackPanel With {.Margin = New Thickness(10)}
            ' There is one row per mapping, in the collection's order.
            For Each mapping In mappings.Mappings
                rows.Children.Add(MakeRow(mapping))
            Next
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(0, 0, 6, 0)}
            ' DialogResult is set, closing the window, only when validation passes. Otherwise the
            ' window stays open and each row shows its mapping's ValidationMessage.
            AddHandler ok.Click, Async Sub()
                                     If Await _Validate(_Mappings, True, True) Then DialogResult = True
                                 End Sub
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(10)}
            buttons.Children.Add(ok)
            ' IsCancel lets Escape or this button close the window without validation.
            buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75})
            Dim layout As New DockPanel
            ' The dock is set before the buttons are added. The ScrollViewer, added last, fills
            ' the space left because DockPanel fills with its last child by default.
            DockPanel.SetDock(buttons, Dock.Bottom)
            layout.Children.Add(buttons)
            layout.Children.Add(New ScrollViewer With {.Content = rows})
            Content = layout
        End Sub

        Private Function MakeRow(mapping As AttributeMapping) As FrameworkElement
            ' The kind box lists every DestinationTypeEnum value and starts on the mapping's
            ' current type.
            Dim kind As New ComboBox With {.Width = 100, .ItemsSource = [Enum].GetValues(GetType(DestinationAttribute.DestinationTypeEnum)), .SelectedItem = mapping.Destination.DestinationType}
            Dim target As New ComboBox With {.Width = 220}
            Dim message As New TextBlock With {.Foreground = System.Windows.Media.Brushes.Firebrick, .Margin = New Thickness(6, 0, 0, 0), .Text = mapping.ValidationMessage}
            ' This refills the target box for the current type: media fields for Field, station
            ' attributes for Attribute, and nothing (disabled) for None.
            Dim showTargets = Sub()
                                  Select Case mapping.Destination.DestinationType
                                      Case DestinationAttribute.DestinationTypeEnum.Field
                                          target.ItemsSource = _Mappings.MediaFields
                                          target.SelectedItem = mapping.Destination.MediaField
                                      Case DestinationAttribute.DestinationTypeEnum.Attribute
                                          target.ItemsSource = _Mappings.MediaAttributes
                                          target.SelectedItem = mapping.Destination.MediaAttribute
                                      Case Else
                                          target.ItemsSource = Nothing
                                  End Select
                                  target.IsEnabled = target.ItemsSource IsNot Nothing
                              End Sub
            ' Called once so the row starts showing the mapping's saved target.
            showTargets()
            AddHandler kind.SelectionChanged, Sub()
                                                  ' The type is stored before showTargets so the right
                                                  ' list is loaded. Replacing the list can raise
                                                  ' target.SelectionChanged, which writes to the
                                                  ' property of the new type.
                                                  mapping.Destination.DestinationType = CType(kind.SelectedItem, DestinationAttribute.DestinationTypeEnum)
                                                  showTargets()
                                              End Sub
            AddHandler target.SelectionChanged, Sub()
                                                    ' TryCast gives Nothing when the selection is
                                                    ' cleared, so validation then reports that no target
                                                    ' is selected.
                                                    If mapping.Destination.DestinationType = DestinationAttribute.DestinationTypeEnum.Field Then mapping.Destination.MediaField = TryCast(target.SelectedItem, MediaCustomFieldType)
                                                    If mapping.Destination.DestinationType = DestinationAttribute.DestinationTypeEnum.Attribute Then mapping.Destination.MediaAttribute = TryCast(target.SelectedItem, StationAttribute)
                                                End Sub
            ' When validation sets ValidationMessage, the row's red text follows.
            AddHandler mapping.PropertyChanged, Sub() message.Text = mapping.ValidationMessage
            Dim row As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 2, 0, 2)}
            row.Children.Add(New TextBlock With {.Text = mapping.Source.Name, .Width = 160, .VerticalAlignment = VerticalAlignment.Center})
            row.Children.Add(kind)
            row.Children.Add(target)
            row.Children.Add(message)
            Return row
        End Function
    End Class
End Namespace
