Imports System.Xml.Linq
Imports System.Xml.XPath

Namespace GaldeLio.Common6
    ''' <summary>
    ''' Reads and writes settings held as elements of an XML document.
    ''' </summary>
    Partial Public NotInheritable Class XmlFn
        Private Sub New()
        End Sub

        ''' <summary>The text of the element at xpath below the root, or defaultValue.</summary>
        Public Shared Function ReadSettingFromXml(document As XDocument, xpath As String, defaultValue As String) As String
            Dim element = document?.Root?.XPathSelectElement(xpath)
            Return If(element Is Nothing, defaultValue, element.Value)
        End Function

        ''' <summary>The element's text converted to T (enums by name or number), or defaultValue.</summary>
        Public Shared Function ReadSettingFromXml(Of T)(document As XDocument, xpath As String, defaultValue As T) As T
            Dim text = ReadSettingFromXml(document, xpath, CStr(Nothing))
            If String.IsNullOrWhiteSpace(text) Then Return defaultValue
            Try
                If GetType(T).IsEnum Then Return CType([Enum].Parse(GetType(T), text.Trim, True), T)
                Return CType(Convert.ChangeType(text, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

        Public Shared Function GetOrCreateElement(parent As XElement, name As String) As XElement
            Dim element = parent.Element(name)
            If element Is Nothing Then
                element = New XElement(name)
                parent.Add(element)
            End If
            Return element
        End Function

        Public Shared Function ToXElement(value As Object, name As String) As XElement
            Return New XElement(name, Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        End Function
    End Class
End Namespace
