Namespace GaldeLio.Multimedia6
    ''' <summary>Helpers for the services the media programs connect to.</summary>
    Public NotInheritable Class Utilities
        ''' <summary>
        ''' The web address of a service given as "host", "host:port" or a full address; a bare host
        ''' gets the service's default port.
        ''' </summary>
        Public Shared Function GetServiceAddress(location As String, defaultPort As Integer) As String
            Dim address = location.Trim()
            If address.Contains("://") Then Return address
            If Not address.Contains(":") Then address &= ":" & defaultPort.ToString(Globalization.CultureInfo.InvariantCulture)
            Return "http://" & address & "/"
        End Function
    End Class
End Namespace
