Imports System.Windows.Media
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>How log items of one kind are shown, trimmed and sent to the now-playing output.</summary>
    Public Class MyriadItemTypeDetailsClass
        Public Property CustomLightColors As Boolean
        ''' <summary>BackColorLight as stored (ARGB).</summary>
        Public Property BackColorLightArgb As Integer = &HFFFFFFFF
        Public Property AutoTrimmable As Boolean
        Public Property OcpSendIfCurrent As Boolean
        Public Property OcpSendIfNext As Boolean

        ''' <summary>
        ''' Kept out of the JSON, so only BackColorLightArgb is stored and this Color is always
        ''' rebuilt from it.
        ''' </summary>
        <JsonIgnore>
        Public Property BackColorLight As Color
            Get
                ' Each channel is shifted down and masked to one byte. For example, &HFF336699
                ' gives A 255, R &H33, G &H66 and B &H99. The mask also strips the sign that an
                ' alpha of 128 or more puts in the Integer.
                Return Color.FromArgb(CByte((BackColorLightArgb >> 24) And &HFF), CByte((BackColorLightArgb >> 16) And &HFF), CByte((BackColorLightArgb >> 8) And &HFF), CByte(BackColorLightArgb And &HFF))
            End Get
            Set(value As Color)
                ' Packs the channels back as AARRGGBB. An alpha of 255 makes the Integer negative,
                ' as the default &HFFFFFFFF (opaque white, -1) is.
                BackColorLightArgb = (CInt(value.A) << 24) Or (CInt(value.R) << 16) Or (CInt(value.G) << 8) Or value.B
            End Set
        End Property
    End Class
End Namespace
