Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6
    ''' <summary>General helpers for files, lists and the program's version.</summary>
    Partial Public Module GeneralEx
        ''' <summary>
        ''' Deletes the file, clearing a read-only or temporary attribute first, so a file that a
        ''' sync or replication left marked is deleted too. A missing file is no error.
        ''' </summary>
        <Extension>
        Public Sub DFSDelete(fileName As String)
            If Not File.Exists(fileName) Then Return
            File.SetAttributes(fileName, FileAttributes.Normal)
            File.Delete(fileName)
        End Sub

        ''' <summary>The list cut into lists of at most size items, in order.</summary>
        <Extension>
        Public Function ToBatches(Of T)(items As List(Of T), size As Integer) As List(Of List(Of T))
            Dim batches As New List(Of List(Of T))
            For i = 0 To items.Count - 1 Step size
                batches.Add(items.GetRange(i, Math.Min(size, items.Count - i)))
            Next
            Return batches
        End Function
    End Module

    ''' <summary>Sizes in bytes as text.</summary>
    Public NotInheritable Class ByteFormatter
        Private Sub New()
        End Sub

        ''' <summary>e.g. 512 gives "512 B", 1536 gives "1.5 KB", 3145728 gives "3 MB".</summary>
        Public Shared Function FormatBytes(bytes As Long) As String
            Dim units = {"B", "KB", "MB", "GB", "TB"}
            Dim value As Double = bytes
            Dim unit = 0
            While Math.Abs(value) >= 1024 AndAlso unit < units.Length - 1
                value /= 1024
                unit += 1
            End While
            Return $"{Math.Round(value, 1).ToString(Globalization.CultureInfo.CurrentCulture)} {units(unit)}"
        End Function
    End Class
End Namespace
