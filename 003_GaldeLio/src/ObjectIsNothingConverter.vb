' Reports True when the bound value is Nothing and False for anything else. This includes an empty
' string or 0, which are not Nothing and so give False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class ObjectIsNothingConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return value Is Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
