Imports System.IO
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadDatabaseCore6.LegacyMyriad4
    Partial Public Class MyriadAudioWall4
        ''' <summary>
        ''' Fills the media item from the cart: title, artist, timing, format, date and (with
        ''' useExtendedInformation, from the extended part when the file has one) its category as a
        ''' song source library attribute, album and year. False when there is no cart.
        ''' </summary>
        Public Shared Function FillMediaFromCart(cart As CRT_FILE_EX_V4, item As MediaItem, useExtendedInformation As Boolean) As Boolean
            If cart.Classic.TotalFileLength < 0 AndAlso String.IsNullOrEmpty(cart.Classic.Title) Then Return False
            With item
                .Title = cart.Classic.Title
                .ArtistNames = If(String.IsNullOrWhiteSpace(cart.Classic.Artist), New List(Of String), New List(Of String) From {cart.Classic.Artist})
                .ItemType = MediaItemTypes.Song
                .TotalLength = TimeSpan.FromMilliseconds(Math.Max(0, cart.Classic.TotalFileLength))
                .Intro.End = TimeSpan.FromMilliseconds(cart.Classic.IntroEnd)
                .Extro.Start = TimeSpan.FromMilliseconds(cart.Classic.ExtroStart)
                .AudioFormat = New AudioFormat With {.FormatType = CType(cart.Classic.FileType, AudioFormat.FormatTypeEnum)}
                If cart.Classic.LastModified > Date.FromOADate(0) Then .LastModifiedDateTime = cart.Classic.LastModified.ToUniversalTime
                Dim category = If(useExtendedInformation AndAlso cart.HasExtendedInformation, cart.CategoryNumber, CInt(cart.Classic.CategoryNumber))
                .Attributes = New List(Of ItemAttribute)
                If category > 0 Then .Attributes.Add(New ItemAttribute(0, AttributeTypeInfo.AttributesTypeEnum.stationattribute_songsourcelibrary, 1, category))
                If useExtendedInformation AndAlso cart.HasExtendedInformation Then
                    .AlbumTitle = cart.AlbumTitle
                    .FirstReleaseYear = cart.ReleaseYear
                End If
            End With
            Return True
        End Function

        ''' <summary>
        ''' Fills the media item from a cart's .inf file ("Key=Value" lines; [sections] and unknown
        ''' keys are skipped): Title, Artist, Album, Year, Composer, Publisher, Label, ISRC, Copyright.
        ''' </summary>
        Public Shared Sub FillMediaFromInfFile(fileName As String, item As MediaItem)
            For Each line In File.ReadAllLines(fileName, Text.Encoding.GetEncoding(1252))
                Dim equals = line.IndexOf("="c)
                If equals <= 0 Then Continue For
                Dim value = line.Substring(equals + 1).Trim
                If value = "" Then Continue For
                Select Case line.Substring(0, equals).Trim.ToLowerInvariant
                    Case "title" : item.Title = value
                    Case "artist" : item.ArtistNames = value.Split("/"c).Select(Function(a) a.Trim).Where(Function(a) a <> "").ToList
                    Case "album" : item.AlbumTitle = value
                    Case "year" : If Val(value) > 0 Then item.FirstReleaseYear = CInt(Val(value))
                    Case "composer" : item.Composer = value
                    Case "publisher" : item.Publisher = value
                    Case "label" : item.RecordLabel = value
                    Case "isrc" : item.ISRC = value
                    Case "copyright" : item.CopyrightTitle = value
                End Select
            Next
        End Sub
    End Class
End Namespace
