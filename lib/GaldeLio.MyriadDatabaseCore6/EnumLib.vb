Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>Station types by the names older code gives them (the same values as StationInfo.StationTypeEnum).</summary>
    Public NotInheritable Class EnumLib
        Private Sub New()
        End Sub

        Public Enum StationTypes
            PlayoutFex = StationInfo.StationTypeEnum.PlayoutFex
        End Enum
    End Class
End Namespace
