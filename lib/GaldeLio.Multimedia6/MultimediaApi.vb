Imports System.IO

Namespace GaldeLio.Multimedia6
    ''' <summary>Level conversions and the kind of media a file holds.</summary>
    Public NotInheritable Class MultimediaApi
        Private Sub New()
        End Sub

        Public Enum MediaTypeEnum
            Unknown
            Audio
            Video
            Image
        End Enum

        ''' <summary>A level in dB as a percentage of full scale: 0 dB is 100, -6 dB about 50.</summary>
        Public Shared Function ConvertDecibelsToPercentage(decibels As Double) As Double
            Return 100 * Math.Pow(10, decibels / 20)
        End Function

        Public Shared Function ConvertPercentageToDecibels(percentage As Double) As Double
            Return 20 * Math.Log10(Math.Max(percentage, 0.000001) / 100)
        End Function

        ''' <summary>The kind of media a file's extension names.</summary>
        Public Shared Function GetMediaTypeFromFileExtension(fileName As String) As MediaTypeEnum
            Select Case Path.GetExtension(If(fileName, "")).ToLowerInvariant()
                Case ".wav", ".mp3", ".mp2", ".ogg", ".opus", ".wma", ".aac", ".m4a", ".flac", ".aif", ".aiff", ".rad"
                    Return MediaTypeEnum.Audio
                Case ".mp4", ".avi", ".wmv", ".mov", ".mkv"
                    Return MediaTypeEnum.Video
                Case ".jpg", ".jpeg", ".png", ".gif", ".bmp"
                    Return MediaTypeEnum.Image
                Case Else
                    Return MediaTypeEnum.Unknown
            End Select
        End Function
    End Class
End Namespace
