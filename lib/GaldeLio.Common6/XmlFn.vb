Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath

Namespace GaldeLio.Common6
    ''' <summary>
    ''' Settings kept as XML: one element per value, read back by path with a default for a value
    ''' that is missing or can't be read.
    ''' </summary>
    Public Module XmlFn
        ''' <summary>
        ''' Reads the value at path (XPath, e.g. "./mixer/mixerType"), relative to the element, or
        ''' to the root element of a document. Returns defaultValue when there is none.
        ''' </summary>
        Public Function ReadSettingFromXml(Of T)(node As XNode, path As String, defaultValue As T) As T
            Dim context As XNode = If(TypeOf node Is XDocument, DirectCast(node, XDocument).Root, node)
            If context Is Nothing Then Return defaultValue
            Dim found = TryCast(context.XPathEvaluate(path), IEnumerable)?.Cast(Of XObject).FirstOrDefault
            Dim text = If(TryCast(found, XElement)?.Value, TryCast(found, XAttribute)?.Value)
            If text Is Nothing Then Return defaultValue
            Try
                Return DirectCast(FromXmlText(text, If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))), T)
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

        Private Function FromXmlText(text As String, target As Type) As Object
            If target Is GetType(String) OrElse target Is GetType(Object) Then Return text
            If target.IsEnum Then Return [Enum].Parse(target, text, True)
            If target Is GetType(Boolean) Then Return XmlConvert.ToBoolean(text.Trim.ToLowerInvariant)
            If target Is GetType(TimeSpan) Then Return XmlConvert.ToTimeSpan(text)
            If target Is GetType(DateTime) Then Return XmlConvert.ToDateTime(text, XmlDateTimeSerializationMode.RoundtripKind)
            Return TypeDescriptor.GetConverter(target).ConvertFromInvariantString(text)
        End Function

        ''' <summary>The value as an element of that name, in the form ReadSettingFromXml reads.</summary>
        <Extension>
        Public Function ToXElement(Of T)(value As T, name As XName) As XElement
            Return New XElement(name, ToXmlText(value))
        End Function

        <Extension>
        Public Function ToXElementCData(value As String, name As XName) As XElement
            Return New XElement(name, New XCData(If(value, "")))
        End Function

        Private Function ToXmlText(value As Object) As Object
            If value Is Nothing Then Return ""
            If TypeOf value Is String OrElse TypeOf value Is Boolean OrElse TypeOf value Is TimeSpan OrElse TypeOf value Is DateTime OrElse
               TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then Return value
            If TypeOf value Is [Enum] Then Return value.ToString
            Return TypeDescriptor.GetConverter(value.GetType).ConvertToInvariantString(value)
        End Function

        ''' <summary>The first child element of that name, added when there is none.</summary>
        Public Function GetOrCreateElement(parent As XElement, name As XName) As XElement
            Dim element = parent.Element(name)
            If element Is Nothing Then
                element = New XElement(name)
                parent.Add(element)
            End If
            Return element
        End Function
    End Module
End Namespace
