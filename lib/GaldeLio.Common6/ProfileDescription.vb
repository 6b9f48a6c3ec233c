Namespace GaldeLio.Common6
    ''' <summary>A profile: its name and where its programs run.</summary>
    Public Class ProfileDescription
        ''' <summary>
        ''' The values are bits that combine, so test them with And rather than with equality.
        ''' </summary>
        <Flags>
        Public Enum LocationTypeFlags
            Local = 1
            Playout = 2
            MyriadPlayout = 4
            ''' <summary>
            ''' Combines Playout (2) and MyriadPlayout (4) into 6.
            ''' </summary>
            MyriadPlayoutAllApplications = Playout Or MyriadPlayout
            ''' <summary>
            ''' Every location together: 1 Or 2 Or 4 gives 7.
            ''' </summary>
            All = Local Or Playout Or MyriadPlayout
        End Enum

        Public Property Name As String
        Public Property LocationType As LocationTypeFlags
    End Class
End Namespace
