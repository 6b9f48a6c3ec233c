' Stand-in for Lawo's EmberPlusSharp: the BER encoding of the Ember+ Glow messages a consumer
' reads (nodes, parameters and their qualified forms) and sends (GetDirectory, parameter values).

Namespace Lawo.EmberPlusSharp.Model
    ''' <summary>A BER element: class (0 universal, 1 application, 2 context), tag number, and either value bytes or children.</summary>
    Friend Class Tlv
        Public Const Universal = 0, Application = 1, Context = 2

        Public Property TagClass As Integer
        Public Property Number As Integer
        Public Property Constructed As Boolean
        Public Property Value As Byte() = {}
        Public ReadOnly Property Children As New List(Of Tlv)

        Public Shared Function Make(tagClass As Integer, number As Integer, ParamArray children() As Tlv) As Tlv
            Dim t As New Tlv With {.TagClass = tagClass, .Number = number, .Constructed = True}
            t.Children.AddRange(children.Where(Function(c) c IsNot Nothing))
            Return t
        End Function

        Public Shared Function Primitive(number As Integer, value As Byte()) As Tlv
            Return New Tlv With {.TagClass = Universal, .Number = number, .Value = value}
        End Function

        ''' <summary>The context-tagged child [number] holding one value, or Nothing.</summary>
        Public Function Item(number As Integer) As Tlv
            Return Children.FirstOrDefault(Function(c) c.TagClass = Context AndAlso c.Number = number)?.Children.FirstOrDefault
        End Function

        Public Function Encode() As Byte()
            Dim content = If(Constructed, Children.SelectMany(Function(c) c.Encode).ToArray, Value)
            Dim result As New List(Of Byte) From {CByte((TagClass << 6) Or If(Constructed, &H20, 0) Or Number)}
            If content.Length < 128 Then
                result.Add(CByte(content.Length))
            Else
                Dim lengthBytes = BitConverter.GetBytes(content.Length).Reverse.SkipWhile(Function(b) b = 0).ToArray
                result.Add(CByte(&H80 Or lengthBytes.Length))
                result.AddRange(lengthBytes)
            End If
            result.AddRange(content)
            Return result.ToArray
        End Function

        ''' <summary>Reads the elements in data from position to limit (or to an end-of-contents mark).</summary>
        Public Shared Function Decode(data As Byte(), ByRef position As Integer, limit As Integer) As List(Of Tlv)
            Dim items As New List(Of Tlv)
            While position < limit
                If data(position) = 0 AndAlso position + 1 < limit AndAlso data(position + 1) = 0 Then
                    position += 2
                    Exit While
                End If
                Dim tag = data(position) : position += 1
                Dim t As New Tlv With {.TagClass = tag >> 6, .Constructed = (tag And &H20) <> 0, .Number = tag And &H1F}
                If t.Number = &H1F Then
                    t.Number = 0
                    Do
                        t.Number = (t.Number << 7) Or (data(position) And &H7F)
                        position += 1
                    Loop While (data(position - 1) And &H80) <> 0
                End If
                Dim lengthByte = data(position) : position += 1
                If lengthByte = &H80 Then
                    t.Children.AddRange(Decode(data, position, limit))
                Else
                    Dim length As Integer = lengthByte
                    If lengthByte > &H80 Then
                        length = 0
                        For i = 1 To lengthByte And &H7F
                            length = (length << 8) Or data(position) : position += 1
                        Next
                    End If
                    If t.Constructed Then
                        Dim inner = position
                        t.Children.AddRange(Decode(data, inner, position + length))
                    Else
                        t.Value = data.Skip(position).Take(length).ToArray
                    End If
                    position += length
                End If
                items.Add(t)
            End While
            Return items
        End Function

        Public Function AsLong() As Long
            Dim result As Long = If(Value.Length > 0 AndAlso (Value(0) And &H80) <> 0, -1L, 0L)
            For Each b In Value
                result = (result << 8) Or b
            Next
            Return result
        End Function

        Public Shared Function FromLong(value As Long) As Tlv
            Dim bytes = BitConverter.GetBytes(value).Reverse.ToList
            While bytes.Count > 1 AndAlso ((bytes(0) = 0 AndAlso (bytes(1) And &H80) = 0) OrElse (bytes(0) = &HFF AndAlso (bytes(1) And &H80) <> 0))
                bytes.RemoveAt(0)
            End While
            Return Primitive(2, bytes.ToArray)
        End Function

        ''' <summary>A relative OID (a path of element numbers), base 128.</summary>
        Public Function AsPath() As Integer()
            Dim path As New List(Of Integer)
            Dim current = 0
            For Each b In Value
                current = (current << 7) Or (b And &H7F)
                If (b And &H80) = 0 Then
                    path.Add(current)
                    current = 0
                End If
            Next
            Return path.ToArray
        End Function

        Public Shared Function FromPath(path As IEnumerable(Of Integer)) As Tlv
            Dim bytes As New List(Of Byte)
            For Each n In path
                Dim part As New List(Of Byte) From {CByte(n And &H7F)}
                n >>= 7
                While n > 0
                    part.Insert(0, CByte(&H80 Or (n And &H7F)))
                    n >>= 7
                End While
                bytes.AddRange(part)
            Next
            Return Primitive(13, bytes.ToArray)
        End Function
    End Class
End Namespace
