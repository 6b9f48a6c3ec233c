Imports System.ComponentModel
Imports System.Windows.Controls
Imports GaldeLio.Common6.Metrics
Imports Prism.Commands

''' <summary>
''' Status window. DisplayCommand keeps a single instance, reusing it and bringing it forward.
''' </summary>
Public Class EngineHostStatusWindow
    Implements INotifyPropertyChanged


    Private Sub StatusWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Call HelperWpf.SetFrameworkElementCulture(Me)
        Call HelperWpf.RemoveWindowControlBoxes(Me)

        Me.Title = String.Format(My.Resources.GeneralResources.ValueStatusText, My.Application.Info.ProductName)

    End Sub

    ''' <summary>
    ''' The PropertyChanged event
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    '''     Allows the notify of property changes to be called from descendant classes.
    ''' </summary>
    ''' <param name="propName">The name of the property to notify of a change.</param>
    Protected Friend Sub NotifyPropertyChanged(propName As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    'We declare DisplayCommand as static because it is *NOT* dependent on an instance of this class
    Public Shared Property DisplayCommand As DelegateCommand(Of Windows.Window) = New DelegateCommand(Of Windows.Window)(AddressOf ExecuteDisplay)

    ''' <summary>
    ''' An already-open window is reused and keeps its first owner. The owner passed in is used
    ''' only when a new window is created.
    ''' </summary>
    Public Shared Sub ExecuteDisplay(owner As Windows.Window)

        Dim unknown As EngineHostStatusWindow = HelperWpf.GetExistingWindow(Of EngineHostStatusWindow)("")

        If unknown Is Nothing Then

            unknown = New EngineHostStatusWindow
            unknown.Owner = owner

        End If

        unknown.Show()
        ' Restores the window if it was minimised.
        unknown.WindowState = Windows.WindowState.Normal
        unknown.Activate()

    End Sub


    ''' <summary>
    ''' Held in a field so the WindowWatcher made for this window stays referenced for as long
    ''' as the window exists.
    ''' </summary>
    Private ReadOnly _WindowWatcher As Object = New WindowWatcher(Me)


    Public Sub New()

        'This call is required by the designer
        Call Me.InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub
End Class
