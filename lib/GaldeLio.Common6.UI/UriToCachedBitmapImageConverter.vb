Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Namespace GaldeLio.Common6.UI
    ''' <summary>
    ''' A file path or URI to its image, read once and kept: the file is read fully on load, so it
    ''' is not held open, and later uses of the same location share the image. Nothing for an empty
    ''' location.
    ''' </summary>
    Public Class UriToCachedBitmapImageConverter
        Implements IValueConverter

        Private Shared ReadOnly _Cache As New Dictionary(Of String, BitmapImage)(StringComparer.OrdinalIgnoreCase)

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim location = TryCast(value, String)
            If String.IsNullOrWhiteSpace(location) Then Return Nothing
            SyncLock _Cache
                Dim image As BitmapImage = Nothing
                If Not _Cache.TryGetValue(location, image) Then
                    image = New BitmapImage
                    image.BeginInit()
                    image.CacheOption = BitmapCacheOption.OnLoad
                    image.UriSource = New Uri(location, UriKind.RelativeOrAbsolute)
                    image.EndInit()
                    image.Freeze()
                    _Cache(location) = image
                End If
                Return image
            End SyncLock
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class
End Namespace
