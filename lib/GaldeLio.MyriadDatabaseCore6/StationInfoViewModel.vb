Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>A station as the views show it: its details and its logo.</summary>
    Partial Public Class StationInfoViewModel
        Public ReadOnly Property Model As StationInfo
        ''' <summary>What the station's enabler code allows, as read when the station was opened.</summary>
        Public Property EnablerCodeInfo As Stations.StationEnablerCodeInfo

        Public Sub New(model As StationInfo)
            Me.Model = model
        End Sub

        Public ReadOnly Property StationLogoFilename As String
            Get
                Return Model.LogoFilename
            End Get
        End Property

        ''' <summary>True when the station names a logo file that is there.</summary>
        Public ReadOnly Property HasStationLogo As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Model.LogoFilename) AndAlso IO.File.Exists(Model.LogoFilename)
            End Get
        End Property
    End Class
End Namespace
