Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace GaldeLio.Multimedia6
    ''' <summary>Draws a volume fade, points of (position, volume) each from 0 to 1, as an image of the line through them.</summary>
    Public Class VolumeFadeToImageConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Each point's volume (Y) is flipped because image y grows downward, so volume 1 sits
            ' at the top of the unit square; for example (0.5, 0.8) becomes (0.5, 0.2).
            Dim points = TryCast(value, IEnumerable(Of Point))?.Select(Function(p) New Point(p.X, 1 - p.Y)).ToList()
            ' A line needs at least two points, so a single point or a value that is not a point
            ' sequence gives no image.
            If points Is Nothing OrElse points.Count < 2 Then Return Nothing
            Dim line As New PathFigure With {.StartPoint = points(0)}
            ' The remaining points are joined in order from the start point, with the segment
            ' stroked.
            line.Segments.Add(New PolyLineSegment(points.Skip(1), True))
            Dim drawing As New DrawingGroup
            ' An unfilled 1 by 1 frame makes the image span the whole unit square even when the
            ' points cover only part of it.
            drawing.Children.Add(New GeometryDrawing(Nothing, Nothing, New RectangleGeometry(New Rect(0, 0, 1, 1))))
            ' The pen width 0.01 is in unit-square coordinates, so it scales with the image to a
            ' hundredth of its size.
            drawing.Children.Add(New GeometryDrawing(Nothing, New Pen(Brushes.Orange, 0.01), New PathGeometry({line})))
            Return New DrawingImage(drawing)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Conversion runs one way only; UnsetValue tells the binding there is no value to
            ' write back.
            Return DependencyProperty.UnsetValue
        End Function
    End Class
End Namespace
