Imports System.Globalization
Imports System.Windows.Data

Public Class BoolRadioConverter
    Implements IValueConverter

    '''<summary>
    ''' A normal conversion returns the value (bool) as it is.
    ''' Setting Inverse to True will return its negation.
    '''</summary>
    Public Property Inverse As Boolean

    ''' <summary>
    ''' CBool(Nothing) is False, so an unset source shows as unchecked unless Inverse is set.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim val = CBool(value)
        Return If(Inverse = True, Not val, val)
    End Function

    ''' <summary>
    ''' An unchecked button returns Nothing instead of a Boolean. A checked one writes True, or
    ''' False when Inverse is set.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim ret = CBool(value)
        Return If(ret = False, Nothing, CObj(Not Inverse))
    End Function
End Class
