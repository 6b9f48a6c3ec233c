Namespace MyriadPlayoutStatus6.Connection
	''' <summary>
	''' One playout computer in the list: its caption and the address the monitor connects to. Saved
	''' as JSON in StatusSettings.json.
	''' </summary>
	Public Class Settings
		Implements ComponentModel.INotifyPropertyChanged

		Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

		Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
			RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
		End Sub

		Private _Caption As String
		Public Property Caption As String
			Get
				Return _Caption
			End Get
			Set(value As String)
				If Equals(_Caption, value) = False Then
					_Caption = value
					NotifyPropertyChanged("Caption")
				End If
			End Set
		End Property

		Private _ComputerAddress As String
		Public Property ComputerAddress As String
			Get
				Return _ComputerAddress
			End Get
			Set(value As String)
				If Equals(_ComputerAddress, value) = False Then
					_ComputerAddress = value
					NotifyPropertyChanged("ComputerAddress")
				End If
			End Set
		End Property
	End Class
End Namespace
