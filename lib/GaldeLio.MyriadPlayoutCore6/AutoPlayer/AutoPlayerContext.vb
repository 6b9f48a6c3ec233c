Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.AutoPlayer
    ''' <summary>What a station's auto player works with: its station, databases and settings.</summary>
    Public Class AutoPlayerContext
        ''' <summary>
        ''' Read by the auto player engine to load media items by ID for its list.
        ''' </summary>
        Public Property MyriadDatabase As MyriadDatabase
        Public Property StationId As Integer
        ''' <summary>
        ''' Passed on when the engine creates its players.
        ''' </summary>
        Public Property CmdLineSilent As Boolean
        Public Property DirectoryDatabase As DirectoryDatabase
        Public Property SharedSettings As SharedSettings
    End Class
End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.UI.AutoPlayer
    ''' <summary>The auto player tile's view model: it follows the context of the station opened last.</summary>
    Public Class AutoPlayerViewModel
        Implements System.ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Private _Context As MyriadPlayoutCore6.AutoPlayer.AutoPlayerContext
        Public Property Context As MyriadPlayoutCore6.AutoPlayer.AutoPlayerContext
            Get
                Return _Context
            End Get
            Set(value As MyriadPlayoutCore6.AutoPlayer.AutoPlayerContext)
                ' Change is checked by reference, so assigning the same context again raises no
                ' PropertyChanged event.
                If _Context Is value Then Return
                _Context = value
                ' Notifies bindings to the Context property, so they pick up the new station's
                ' context.
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(Context)))
            End Set
        End Property
    End Class
End Namespace
