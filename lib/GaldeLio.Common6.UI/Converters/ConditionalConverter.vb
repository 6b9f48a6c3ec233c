Imports System.Globalization
Imports System.Windows.Data

Namespace GaldeLio.Common6.Converters
    ''' <summary>
    ''' Gives the converter parameter while the bound value is True (e.g. a dark theme's image while
    ''' the dark theme is on); otherwise the target keeps the value it has.
    ''' </summary>
    Public Class ConditionalConverter
        Implements IValueConverter

        Public Shared ReadOnly Property GetInstance As New ConditionalConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return If(TypeOf value Is Boolean AndAlso CBool(value), parameter, Binding.DoNothing)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class
End Namespace
