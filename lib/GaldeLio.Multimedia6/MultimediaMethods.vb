Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.Multimedia6
    ''' <summary>Audio file helpers.</summary>
    Partial Public NotInheritable Class MultimediaMethods
        Private Sub New()
        End Sub

        ''' <summary>The file extension (with its dot) of an audio format, e.g. ".mp3".</summary>
        Public Shared Function GetAudioFileExtension(formatType As AudioFormat.FormatTypeEnum) As String
            Select Case formatType
                Case AudioFormat.FormatTypeEnum.mp3
                    Return ".mp3"
                Case AudioFormat.FormatTypeEnum.rad
                    Return ".rad"
                Case Else
                    Return ".wav"
            End Select
        End Function
    End Class
End Namespace
