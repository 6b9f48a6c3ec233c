' Stand-in for Telerik UI for WPF (not served): a plain WPF tree view that reports a change of its selected item as a selection change,
' and finds an item by its path (the texts of the items down to it, joined by "").
Namespace Telerik.Windows.Controls
    Public Class RadTreeView
        Inherits TreeView

        Public Event SelectionChanged As SelectionChangedEventHandler

        Protected Overrides Sub OnSelectedItemChanged(e As RoutedPropertyChangedEventArgs(Of Object))
            MyBase.OnSelectedItemChanged(e)
            Dim removed = If(e.OldValue Is Nothing, New Object() {}, {e.OldValue})
            Dim added = If(e.NewValue Is Nothing, New Object() {}, {e.NewValue})
            RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(Primitives.Selector.SelectionChangedEvent, removed, added))
        End Sub

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New RadTreeViewItem
        End Function

        ''' <summary>The item container of the selected item.</summary>
        Public ReadOnly Property SelectedContainer As RadTreeViewItem
            Get
                Return FindContainer(Me, Function(c) c.IsSelected)
            End Get
        End Property

        Private Shared Function FindContainer(parent As ItemsControl, match As Func(Of RadTreeViewItem, Boolean)) As RadTreeViewItem
            For Each item In parent.Items
                Dim container = TryCast(parent.ItemContainerGenerator.ContainerFromItem(item), RadTreeViewItem)
                If container Is Nothing Then Continue For
                If match(container) Then Return container
                Dim found = FindContainer(container, match)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        ''' <summary>Expands the items down the path and gives the last; Nothing when a step is not found.</summary>
        Private Function ExpandPath(path As String) As RadTreeViewItem
            Dim parent As ItemsControl = Me
            Dim container As RadTreeViewItem = Nothing
            For Each header In path.Split("\"c)
                container = Nothing
                For Each item In parent.Items
                    Dim candidate = TryCast(If(TryCast(item, RadTreeViewItem), parent.ItemContainerGenerator.ContainerFromItem(item)), RadTreeViewItem)
                    If candidate IsNot Nothing AndAlso String.Equals(If(candidate.Header, item)?.ToString(), header) Then container = candidate : Exit For
                Next
                If container Is Nothing Then Return Nothing
                container.IsExpanded = True
                container.UpdateLayout()
                parent = container
            Next
            Return container
        End Function

        Public Sub BringPathIntoView(path As String)
            ExpandPath(path)?.BringIntoView()
        End Sub

        Public Sub SelectItemByPath(path As String)
            Dim container = ExpandPath(path)
            If container IsNot Nothing Then container.IsSelected = True
        End Sub
    End Class
End Namespace
