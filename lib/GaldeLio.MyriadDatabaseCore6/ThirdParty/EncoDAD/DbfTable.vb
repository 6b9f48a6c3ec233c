Imports System.IO
Imports System.Text

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' Reads the rows of a dBASE (.DBF) table: the header gives the record count and length, the
    ''' field descriptors (32 bytes each, ended by 0x0D) the name, type and width of each field.
    ''' Deleted rows ('*') are skipped; C fields are trimmed text, D fields YYYYMMDD dates, N/F
    ''' numbers, L logicals.
    ''' </summary>
    Friend Class DbfTable
        ''' <summary>
        ''' Offset is the field's byte position inside a record. Positions start at 1 because byte 0
        ''' of every record holds the deletion mark.
        ''' </summary>
        Private Class Field
            Public Name As String
            Public Type As Char
            Public Offset As Integer
            Public Length As Integer
        End Class

        Public Shared Function ReadRows(fileName As String) As List(Of Dictionary(Of String, Object))
            Dim rows As New List(Of Dictionary(Of String, Object))
            Dim encoding = Text.Encoding.GetEncoding(1252)
            Using reader As New BinaryReader(File.OpenRead(fileName))
                Dim header = reader.ReadBytes(32)
                ' Header bytes 4 to 7 hold the record count. Bytes 8 to 9 hold the header length,
                ' and bytes 10 to 11 hold the length of one record.
                Dim recordCount = BitConverter.ToInt32(header, 4)
                Dim headerLength = BitConverter.ToInt16(header, 8)
                Dim recordLength = BitConverter.ToInt16(header, 10)
                Dim fields As New List(Of Field)
                Dim offset = 1
                Do
                    ' Only the first byte of each descriptor is read at first. A 0x0D terminator,
                    ' or the end of the stream, stops the field list before the other 31 bytes are
                    ' read.
                    Dim descriptor = reader.ReadBytes(1)
                    If descriptor.Length = 0 OrElse descriptor(0) = &HD Then Exit Do
                    Dim rest = reader.ReadBytes(31)
                    ' The name is the first 11 descriptor bytes, cut at the first zero byte.
                    Dim nameBytes = {descriptor(0)}.Concat(rest.Take(10)).TakeWhile(Function(b) b <> 0).ToArray
                    ' The type is descriptor byte 11 and the width is descriptor byte 16. The
                    ' width is a single byte, so a field is at most 255 wide.
                    Dim field As New Field With {.Name = Encoding.ASCII.GetString(nameBytes), .Type = ChrW(rest(10)), .Offset = offset, .Length = rest(15)}
                    fields.Add(field)
                    offset += field.Length
                Loop
                ' Records start at the header length, which may lie past the 0x0D terminator, so
                ' the reader moves there instead of reading on.
                reader.BaseStream.Position = headerLength
                For i = 1 To recordCount
                    Dim record = reader.ReadBytes(recordLength)
                    ' A short final read means the file holds fewer records than the header says,
                    ' so reading stops there.
                    If record.Length < recordLength Then Exit For
                    If record(0) = AscW("*"c) Then Continue For
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For Each field In fields
                        ' Field names with the same letters in a different case land on one key,
                        ' and the last such field's value is kept.
                        row(field.Name) = ParseValue(field.Type, encoding.GetString(record, field.Offset, field.Length).Trim)
                    Next
                    rows.Add(row)
                Next
            End Using
            Return rows
        End Function

        Private Shared Function ParseValue(type As Char, text As String) As Object
            Select Case Char.ToUpperInvariant(type)
                Case "N"c, "F"c
                    Dim number As Double
                    ' Parsed with the invariant culture, so the decimal point is always ".". A
                    ' blank or unparseable number gives DBNull.
                    Return If(Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number), CObj(number), DBNull.Value)
                Case "D"c
                    Dim day As Date
                    ' Only exactly eight digits in year-month-day order parse. A blank date gives
                    ' DBNull.
                    Return If(Date.TryParseExact(text, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, day), CObj(day), DBNull.Value)
                Case "L"c
                    ' Returns a Boolean. T, t, Y or y as the first character give True. An empty
                    ' text becomes "?" and so gives False.
                    Return "TtYy".Contains(If(text = "", "?", text.Substring(0, 1)))
                Case Else
                    Return text
            End Select
        End Function
    End Class
End Namespace
