Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace GaldeLio.Multimedia6
    ''' <summary>Draws a channel's volume levels (0 to 1, oldest first) as an image of bars, one per level, growing from the bottom.</summary>
    Public Class VolumeDataToImageConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim levels = TryCast(value, IEnumerable(Of Double))?.ToList()
            If levels Is Nothing OrElse levels.Count = 0 Then Return Nothing
            Dim bars As New GeometryGroup
            For i As Integer = 0 To levels.Count - 1
                Dim level = Math.Max(0, Math.Min(1, levels(i)))
                bars.Children.Add(New RectangleGeometry(New Rect(i, 1 - level, 1, level)))
            Next
            Dim drawing As New DrawingGroup
            ' An unfilled frame keeps the image's full height when all levels are low.
            drawing.Children.Add(New GeometryDrawing(Nothing, Nothing, New RectangleGeometry(New Rect(0, 0, levels.Count, 1))))
            drawing.Children.Add(New GeometryDrawing(Brushes.LimeGreen, Nothing, bars))
            Return New DrawingImage(drawing)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return DependencyProperty.UnsetValue
        End Function
    End Class
End Namespace
