Namespace GaldeLio.SmoothStream6
    Partial Public Class AudioPlayer
        ''' <summary>Which SMX audio library the players use: none until it is initialised.</summary>
        Public Enum SmxVersionEnum
            None
            Smx6
        End Enum

        ''' <summary>The SMX library the players use, set when the library is initialised.</summary>
        Public Shared Property SMXVersion As SmxVersionEnum = SmxVersionEnum.None
    End Class
End Namespace
