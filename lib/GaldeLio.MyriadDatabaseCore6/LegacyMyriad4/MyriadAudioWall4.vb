Imports System.IO

Namespace GaldeLio.MyriadDatabaseCore6.LegacyMyriad4
    ''' <summary>
    ''' Reads the cart files of a Myriad v4 AudioWall. A cart's .lst file is one little-endian
    ''' record: the classic part (Title and Artist, 50 bytes of Windows-1252 text each, padded with
    ''' NUL or space; CategoryNumber Int16; FileType Int16; TotalFileLength, IntroEnd and
    ''' ExtroStart Int32 milliseconds; LastModified Double OLE date) then the extended part
    ''' (CategoryNumber Int32; AlbumTitle 50 bytes; ReleaseYear Int16), which older files lack.
    ''' </summary>
    Partial Public Class MyriadAudioWall4
        Private Const TEXT_LENGTH As Integer = 50

        Public Structure CRT_FILE_V4
            Public Title As String
            Public Artist As String
            Public CategoryNumber As Short
            Public FileType As Short
            ''' <summary>Milliseconds; -1 when there is no cart.</summary>
            Public TotalFileLength As Integer
            Public IntroEnd As Integer
            Public ExtroStart As Integer
            Public LastModified As Date
        End Structure

        Public Structure CRT_FILE_EX_V4
            Public Classic As CRT_FILE_V4
            Public CategoryNumber As Integer
            Public AlbumTitle As String
            Public ReleaseYear As Short
            ''' <summary>False when the file held only the classic part.</summary>
            Public HasExtendedInformation As Boolean
        End Structure

        ''' <summary>The cart in the file; a missing or short file gives a cart whose TotalFileLength is -1.</summary>
        Public Shared Function GetCartFromFile(fileName As String) As CRT_FILE_EX_V4
            Dim cart As New CRT_FILE_EX_V4
            cart.Classic.TotalFileLength = -1
            If Not File.Exists(fileName) Then Return cart
            Try
                Using reader As New BinaryReader(File.OpenRead(fileName))
                    Dim classic As New CRT_FILE_V4 With {
                        .Title = ReadText(reader),
                        .Artist = ReadText(reader),
                        .CategoryNumber = reader.ReadInt16,
                        .FileType = reader.ReadInt16,
                        .TotalFileLength = reader.ReadInt32,
                        .IntroEnd = reader.ReadInt32,
                        .ExtroStart = reader.ReadInt32,
                        .LastModified = Date.FromOADate(reader.ReadDouble)}
                    cart.Classic = classic
                    If reader.BaseStream.Position < reader.BaseStream.Length Then
                        cart.CategoryNumber = reader.ReadInt32
                        cart.AlbumTitle = ReadText(reader)
                        cart.ReleaseYear = reader.ReadInt16
                        cart.HasExtendedInformation = True
                    End If
                End Using
            Catch ex As EndOfStreamException
                cart = New CRT_FILE_EX_V4
                cart.Classic.TotalFileLength = -1
            End Try
            Return cart
        End Function

        Private Shared Function ReadText(reader As BinaryReader) As String
            Dim bytes = reader.ReadBytes(TEXT_LENGTH)
            If bytes.Length < TEXT_LENGTH Then Throw New EndOfStreamException
            Return Text.Encoding.GetEncoding(1252).GetString(bytes).TrimEnd(ChrW(0), " "c)
        End Function
    End Class
End Namespace
