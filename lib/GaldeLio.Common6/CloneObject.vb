Imports System.IO
Imports System.Xml.Serialization

Namespace GaldeLio.Common6
    ''' <summary>Copies of objects.</summary>
    Public NotInheritable Class CloneObject
        Private Sub New()
        End Sub

        ''' <summary>A deep copy of the object's public state, made by writing it as XML and reading it back.</summary>
        Public Shared Function CloneEx(Of T)(source As T) As T
            If source Is Nothing Then Return Nothing
            Dim serializer As New XmlSerializer(GetType(T))
            Using stream As New MemoryStream
                serializer.Serialize(stream, source)
                stream.Position = 0
                Return DirectCast(serializer.Deserialize(stream), T)
            End Using
        End Function
    End Class
End Namespace
