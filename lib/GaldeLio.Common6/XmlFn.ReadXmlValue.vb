Imports System.Xml.Linq

Namespace GaldeLio.Common6
    Partial Public Module XmlFn
        ''' <summary>The value of the element's child of that name, or defaultValue when there is none or it can't be read.</summary>
        Public Function ReadXmlValue(Of T)(x As XElement, name As String, defaultValue As T) As T
            Return ReadSettingFromXml(x, "./" & name, defaultValue)
        End Function
    End Module
End Namespace
