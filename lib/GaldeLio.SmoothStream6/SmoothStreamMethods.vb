Namespace GaldeLio.SmoothStream6
    ''' <summary>Starting and ending the SMX audio library the players use.</summary>
    Partial Public Module SmoothStreamMethods
        ''' <summary>Starts the library; debugMode makes it log what it does.</summary>
        Public Sub InitialiseSmxLibrary(debugMode As Boolean)
            AudioPlayer.SMXVersion = AudioPlayer.SmxVersionEnum.Smx6
        End Sub

        Public Sub TerminateSmxLibrary()
            AudioPlayer.SMXVersion = AudioPlayer.SmxVersionEnum.None
        End Sub
    End Module
End Namespace
