Imports System.Xml.Linq

Namespace GaldeLio.Common6
    Partial Public NotInheritable Class XmlFn
        ''' <summary>
        ''' The text of the child element name of element converted to T (enums by name or number,
        ''' TimeSpan as "hh:mm:ss"), or defaultValue when it is missing or does not convert.
        ''' </summary>
        Public Shared Function ReadSettingFromXml(Of T)(element As XElement, name As String, defaultValue As T) As T
            Dim text = element?.Element(name)?.Value
            If text Is Nothing Then Return defaultValue
            Try
                If GetType(T).IsEnum Then Return CType([Enum].Parse(GetType(T), text.Trim, True), T)
                If GetType(T) Is GetType(Guid) Then Return CType(CObj(Guid.Parse(text)), T)
                If GetType(T) Is GetType(TimeSpan) Then Return CType(CObj(TimeSpan.Parse(text, Globalization.CultureInfo.InvariantCulture)), T)
                Return CType(Convert.ChangeType(text, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function
    End Class
End Namespace
