Namespace GaldeLio.MyriadDatabaseCore6.ThirdParty.mAirList
    ''' <summary>One mAirList source value and where it is imported to; ValidationMessage holds what is wrong with it.</summary>
    Public Class AttributeMapping
        Implements ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Raised only when ValidationMessage is set; AttributeMapWindow rows listen for it.
        ''' </summary>
        Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

        Public Property Source As mAirListAttribute
        ''' <summary>
        ''' A Destination is created with each mapping, so it is never Nothing at first. Its type
        ''' starts as None, the enum's first value.
        ''' </summary>
        Public Property Destination As New DestinationAttribute

        Private _ValidationMessage As String
        Public Property ValidationMessage As String
            Get
                Return _ValidationMessage
            End Get
            Set(value As String)
                ' The event is raised on every set, including Nothing, which clears the row's
                ' message.
                _ValidationMessage = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(ValidationMessage)))
            End Set
        End Property
    End Class
End Namespace
