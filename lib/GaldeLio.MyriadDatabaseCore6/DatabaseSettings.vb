Imports System.Globalization

Namespace GaldeLio.MyriadDatabaseCore6
    ''' <summary>
    ''' The settings kept in a Myriad database's Settings table, by name (station 0) or by name and
    ''' station ("Name@Station").
    ''' </summary>
    Partial Public Class DatabaseSettings
        Public ReadOnly Property Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Media As MediaSettings

        Public Sub New()
            ' MediaSettings reads and writes through this object, so it is made once here with Me
            ' as its owner.
            Media = New MediaSettings(Me)
        End Sub

        ''' <summary>
        ''' Station 0 is database-wide and keeps the bare key; key "Station.Settings" with station 3
        ''' becomes "Station.Settings@3".
        ''' </summary>
        Friend Shared Function SettingName(key As String, stationId As Integer) As String
            Return If(stationId = 0, key, $"{key}@{stationId.ToInvariantString}")
        End Function

        Public Property Setting(key As String, stationId As Integer) As Object
            Get
                Dim value As String = Nothing
                ' A missing name gives Nothing rather than an empty string, so callers can tell an
                ' unset value from a set one.
                Return If(Values.TryGetValue(SettingName(key, stationId), value), value, Nothing)
            End Get
            Set(value As Object)
                ' Values are stored as invariant-culture strings, so 1.5 is "1.5" in any locale
                ' and True is "True".
                Values(SettingName(key, stationId)) = Convert.ToString(value, CultureInfo.InvariantCulture)
            End Set
        End Property

        Public Function ReadInteger(key As String, defaultValue As Integer) As Integer
            Dim number As Integer
            ' Only the station-0 value is read; a missing value or text such as "1.5" returns
            ' defaultValue.
            Return If(Integer.TryParse(CStr(Setting(key, 0)), NumberStyles.Integer, CultureInfo.InvariantCulture, number), number, defaultValue)
        End Function

        ''' <summary>The media settings: the highest Media ID and which playout system the database serves.</summary>
        Public Class MediaSettings
            Private ReadOnly _Owner As DatabaseSettings

            Friend Sub New(owner As DatabaseSettings)
                _Owner = owner
            End Sub

            Public Property MaxMediaId As Integer
                Get
                    ' 99999 when unset, which gives ItemIdLength five digits.
                    Return _Owner.ReadInteger("Media.MaxMediaId", 99999)
                End Get
                Set(value As Integer)
                    _Owner.Setting("Media.MaxMediaId", 0) = value
                End Set
            End Property

            Public Property DatabasePlayoutMode As DatabasePlayoutModeEnum
                Get
                    ' Unset reads as Myriad6 (0); an out-of-range stored number is cast through
                    ' unchanged.
                    Return CType(_Owner.ReadInteger("Media.DatabasePlayoutMode", DatabasePlayoutModeEnum.Myriad6), DatabasePlayoutModeEnum)
                End Get
                Set(value As DatabasePlayoutModeEnum)
                    _Owner.Setting("Media.DatabasePlayoutMode", 0) = CInt(value)
                End Set
            End Property
        End Class
    End Class
End Namespace
