' Dialog that holds the EncoDADPlayoutSystem passed to its constructor and exposes it through a
' property that raises PropertyChanged, so elements bound to it can refresh. On load it applies
' the culture and strips the title-bar control boxes. OK and Cancel close it by setting
' DialogResult to True or False.
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI

''' <summary>
''' Interaction logic for EncoDADGroupMappingWindow.xaml
''' </summary>
Public Class EncoDADGroupMappingWindow : Inherits System.Windows.Window : Implements ComponentModel.INotifyPropertyChanged

#Region " NotifyPropertyChanged "
  Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
  Protected Friend Sub NotifyPropertyChanged(propName As String)
    RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
  End Sub
#End Region

#Region " Public Properties "
  Private _EncoDAD As EncoDADPlayoutSystem

  Property EncoDAD As EncoDADPlayoutSystem
    Get
      Return Me._EncoDAD
    End Get
    Set(value As EncoDADPlayoutSystem)
      ' When no system is held yet, any value is stored and notified, Nothing included; otherwise
      ' the notification fires only if Equals reports a difference.
      If (Me._EncoDAD Is Nothing) OrElse (Not Me._EncoDAD.Equals(value)) Then

        Me._EncoDAD = value
        Me.NotifyPropertyChanged(NameOf(Me.EncoDAD))

      End If
    End Set
  End Property

#End Region

#Region " Constructors "
  Public Sub New(ByVal encoDAD As EncoDADPlayoutSystem)

    ' Components are built before the property is set, so the window's elements already exist when
    ' its PropertyChanged is raised.
    Me.InitializeComponent()
    Me.EncoDAD = encoDAD

  End Sub
#End Region

#Region " Window Overrides "
  Protected Overrides Sub OnSourceInitialized(ByVal e As System.EventArgs)
    MyBase.OnSourceInitialized(e)

    ' This runs once the window's native handle exists, and the background hook is attached only
    ' under the dark theme.
    If TelerikMethods.Current.IsDarkTheme Then
      BackgroundColourManager.HookWindowForBackground(Me)
    End If

  End Sub
#End Region

#Region " Window "
  Private Sub EncoDADGroupMappingWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    HelperWpf.SetFrameworkElementCulture(Me)
    HelperWpf.RemoveWindowControlBoxes(Me)

  End Sub

  Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click

    Try
      Me.DialogResult = False
    Catch ex As Exception
      'Ignore if there is no parent for the DialogResult to set to.
    End Try

  End Sub

  Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click

    Try
      Me.DialogResult = True
    Catch ex As Exception
      'Ignore if there is no parent for the DialogResult to set to.
    End Try

  End Sub
#End Region

End Class
