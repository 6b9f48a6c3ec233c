' Wraps a TCPConnection to one server, reads the server's version from its information string, and
' compares it with a reference version. Create it with a Settings, then call Startup, which starts
' an asynchronous connect to the settings address on port 6950. When the server information
' arrives, the handler parses it into ConnectionString and MyriadVersion. Setting MyriadVersion
' also sets MyriadVersionString. Changing MyriadVersion or ComparisonVersion raises a notification
' for the computed ComparedToVersionResult. Shutdown stops the connection.
Namespace MyriadPlayoutStatus6.Connection
	Public Class MyriadConnection
		Implements ComponentModel.INotifyPropertyChanged

#Region " Notify Property Changed "
		Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

		Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
			RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
		End Sub
#End Region

#Region " Properties "
		Private _Settings As Settings
		Public Property Settings As Settings
			Get
				Return _Settings
			End Get
			Set(value As Settings)
				If _Settings Is Nothing OrElse Equals(_Settings, value) = False Then
					_Settings = value
					NotifyPropertyChanged("Settings")
				End If
			End Set
		End Property

		Private _ComparisonVersion As Version
		Public Property ComparisonVersion As Version
			Get
				Return _ComparisonVersion
			End Get
			Set(value As Version)
				If _ComparisonVersion Is Nothing OrElse Equals(_ComparisonVersion, value) = False Then
					_ComparisonVersion = value
					NotifyPropertyChanged("ComparisonVersion")
					' ComparedToVersionResult has no backing field, so every change to one of its
					' inputs must announce it for bindings to refresh.
					NotifyPropertyChanged("ComparedToVersionResult")
				End If
			End Set
		End Property

		Public Enum ComparedToVersionResultEnum
			NoComparison
			[Same]
			Older
			Newer
		End Enum

		Private _IsEnabled As Boolean = True ' By default all connections are enabled.

		Public Property IsEnabled As Boolean
			Get
				Return _IsEnabled
			End Get
			Set(value As Boolean)
				If _IsEnabled.Equals(value) = False Then
					_IsEnabled = value
					NotifyPropertyChanged("IsEnabled")
				End If
			End Set
		End Property

		''' <summary>
		''' Because the field is WithEvents, the Handles clauses below attach to whichever
		''' TCPConnection is assigned and detach from the one it replaces.
		''' </summary>
		Private WithEvents _Connection As TCPConnection
		Public Property Connection As TCPConnection
			Get
				Return _Connection
			End Get
			Set(value As TCPConnection)
				If _Connection Is Nothing OrElse Equals(_Connection, value) = False Then
					_Connection = value
					NotifyPropertyChanged("Connection")
				End If
			End Set
		End Property
		Private Sub _Connection_Connected(sender As TCPConnection, e As EventArgs) Handles _Connection.Connected

		End Sub

		Private Sub _Connection_MessageReceived(sender As Object, e As TCPConnection.MessageEventArgs) Handles _Connection.MessageReceived
		End Sub

		Private Sub _Connection_ServerInformationRecieved(sender As TCPConnection, e As EventArgs) Handles _Connection.ServerInformationRecieved
			Dim SIRes As String = sender.ServerInformation

			' A VB string comparison treats Nothing as "", so both Nothing and an empty string
			' take the Else branch.
			If SIRes > "" Then

				Dim OutStr As String

				' Get 2nd word, = followed by stuff up to space or EOL
				OutStr = GetStringSection2(SIRes, "Version", "=", False, " ", True)

				If OutStr > "" Then
					' For example, if OutStr is "6.1.2", ConnectionString becomes "v6.1.2" and
					' TryParse receives "6.1.2". An unparsable value still updates
					' ConnectionString but leaves MyriadVersion as it was.
					ConnectionString = "v" & OutStr

					Dim V As New Version
					If Version.TryParse(ConnectionString.Substring(1), V) Then
						MyriadVersion = V
					End If
				End If

				'now trap v5 server information string:
				Dim BrPos = SIRes.IndexOf(" v", StringComparison.InvariantCultureIgnoreCase)
				' A match at position 0, or one not followed by a digit, is excluded. When found,
				' this overrides the result above,
				' e.g. "Server v5.0.3" gives "v5.0.3" and parses as 5.0.3. Any trailing text makes
				' TryParse fail, which leaves MyriadVersion unchanged.
				If BrPos > 0 AndAlso BrPos + 2 < SIRes.Length AndAlso Char.IsDigit(SIRes(BrPos + 2)) Then
					' Starting at BrPos + 1 skips the leading space but keeps the "v", which
					' Substring(1) then strips before parsing.
					ConnectionString = SIRes.Substring(BrPos + 1)
					Dim V As New Version
					If Version.TryParse(ConnectionString.Substring(1), V) Then
						MyriadVersion = V
					End If

				End If

			Else
				' Only ConnectionString is cleared here. MyriadVersion and MyriadVersionString
				' keep their last values.
				ConnectionString = ""
			End If
		End Sub

		Private Sub _Connection_StatusChanged(sender As TCPConnection, e As EventArgs) Handles _Connection.StatusChanged
		End Sub


		Private _ConnectionString As String
		Public Property ConnectionString As String
			Get
				Return _ConnectionString
			End Get
			Private Set(value As String)
				If _ConnectionString Is Nothing OrElse Equals(_ConnectionString, value) = False Then
					_ConnectionString = value
					NotifyPropertyChanged("ConnectionString")
				End If
			End Set
		End Property

		' This is set to the version of Myriad connected
		Private _MyriadVersionString As String

		Public Property MyriadVersionString As String
			Get
				Return _MyriadVersionString
			End Get
			Private Set(value As String)
				If _MyriadVersionString Is Nothing OrElse Equals(_MyriadVersionString, value) = False Then
					_MyriadVersionString = value
					NotifyPropertyChanged("MyriadVersionString")
				End If
			End Set
		End Property

		Private _MyriadVersion As Version

		Public Property MyriadVersion As Version
			Get
				Return _MyriadVersion
			End Get
			Set(value As Version)
				If _MyriadVersion Is Nothing OrElse Equals(_MyriadVersion, value) = False Then
					_MyriadVersion = value
					' MyriadVersionString mirrors MyriadVersion with a "v" prefix, for example
					' 5.0.3 becomes "v5.0.3", and it becomes Nothing when the version is cleared.
					If value Is Nothing Then
						MyriadVersionString = Nothing
					Else
						MyriadVersionString = "v" & value.ToString
					End If
					NotifyPropertyChanged("MyriadVersion")
					NotifyPropertyChanged("ComparedToVersionResult")
				End If
			End Set
		End Property


		Public ReadOnly Property ComparedToVersionResult As ComparedToVersionResultEnum
			Get
				' NoComparison is returned until both versions are known.
				If ComparisonVersion Is Nothing Then Return ComparedToVersionResultEnum.NoComparison
				If MyriadVersion Is Nothing Then Return ComparedToVersionResultEnum.NoComparison
				' Version compares component by component, and an undefined component counts as
				' lower. So 6.1 against 6.1.0 gives Older, while 6.2 against 6.1.9 gives Newer.
				If MyriadVersion > ComparisonVersion Then Return ComparedToVersionResultEnum.Newer
				If MyriadVersion < ComparisonVersion Then Return ComparedToVersionResultEnum.Older
				Return ComparedToVersionResultEnum.Same
			End Get
		End Property

#End Region


#Region " Init "
		Public Sub New(settings As Settings)
			Me.Settings = settings
			' The connection is built in debug mode only when the application's debug mode is
			' Debug. Incoming messages are split on a carriage return.
			Me.Connection = New TCPConnection(___BRDebug.DebugMode = Enums.DebugMode.Debug) With {.MessageTerminator = vbCr}
		End Sub
#End Region

#Region " Connection "
		Public Sub Startup()
			' The port is fixed at 6950. Because the start is asynchronous, this returns before
			' the connection is made, and results arrive later through the handled events.
			Me.Connection.StartConnectionAsync(Me.Settings.ComputerAddress, 6950, False)
		End Sub

		Public Sub Shutdown()
			' The Nothing check lets Shutdown be called even when Connection has been set to
			' Nothing.
			If Me.Connection IsNot Nothing Then Me.Connection.StopConnection()
		End Sub


#End Region

	End Class

End Namespace
