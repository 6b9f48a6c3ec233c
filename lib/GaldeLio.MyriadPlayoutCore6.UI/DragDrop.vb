Imports GongSolutions.Wpf.DragDrop

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>
    ''' Joins WPF drag and drop to a view that is a drop target: a style sets the attached Instance
    ''' property on the view, which is then told of each drag over it and of each drop.
    ''' </summary>
    Public Class DragDrop
        Public Shared ReadOnly Instance As New DragDrop

        Public Shared ReadOnly InstanceProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Instance", GetType(DragDrop), GetType(DragDrop), New PropertyMetadata(Nothing, AddressOf InstanceChanged))

        Public Shared Function GetInstance(element As DependencyObject) As DragDrop
            Return CType(element.GetValue(InstanceProperty), DragDrop)
        End Function

        Public Shared Sub SetInstance(element As DependencyObject, value As DragDrop)
            element.SetValue(InstanceProperty, value)
        End Sub

        Private Shared Sub InstanceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim element = TryCast(d, UIElement)
            If element Is Nothing OrElse Not TypeOf d Is IDropTarget Then Return
            RemoveHandler element.DragOver, AddressOf ElementDragOver
            RemoveHandler element.Drop, AddressOf ElementDrop
            element.AllowDrop = e.NewValue IsNot Nothing
            If e.NewValue Is Nothing Then Return
            AddHandler element.DragOver, AddressOf ElementDragOver
            AddHandler element.Drop, AddressOf ElementDrop
        End Sub

        Private Shared Sub ElementDragOver(sender As Object, e As DragEventArgs)
            Dim info As New DropInfo(sender, e)
            DirectCast(sender, IDropTarget).DragOver(info)
            info.Finish(e)
        End Sub

        Private Shared Sub ElementDrop(sender As Object, e As DragEventArgs)
            Dim info As New DropInfo(sender, e)
            DirectCast(sender, IDropTarget).Drop(info)
            info.Finish(e)
        End Sub

        ''' <summary>What is dragged (the dragged object itself when it is the only format, else the data object), onto which item and view.</summary>
        Private Class DropInfo
            Implements IDropInfo

            Public Sub New(target As Object, e As DragEventArgs)
                Dim formats = e.Data.GetFormats()
                Data = If(formats.Length = 1, e.Data.GetData(formats(0)), e.Data)
                TargetItem = TryCast(e.OriginalSource, FrameworkElement)?.DataContext
                VisualTarget = TryCast(target, UIElement)
                Effects = DragDropEffects.None
            End Sub

            Public ReadOnly Property Data As Object Implements IDropInfo.Data
            Public ReadOnly Property TargetItem As Object Implements IDropInfo.TargetItem
            Public ReadOnly Property VisualTarget As UIElement Implements IDropInfo.VisualTarget
            Public Property Effects As DragDropEffects Implements IDropInfo.Effects
            Public Property NotHandled As Boolean Implements IDropInfo.NotHandled

            Public Sub Finish(e As DragEventArgs)
                e.Effects = Effects
                e.Handled = Not NotHandled
            End Sub
        End Class
    End Class
End Namespace
