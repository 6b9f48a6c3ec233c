Imports System.ComponentModel

Namespace GaldeLio.MyriadPlayoutCore6.UI
    ''' <summary>One page of the setup wizard, as its page list shows it.</summary>
    Public Class SetupWizardPage
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' PageType is fixed here for the page's life. Only Status changes afterwards.
        ''' </summary>
        Public Sub New(pageType As SetupWizardPageEnum)
            Me.PageType = pageType
        End Sub

        Public ReadOnly Property PageType As SetupWizardPageEnum

        Private _Status As SetupWizardPageStatusEnum

        Public Property Status As SetupWizardPageStatusEnum
            Get
                Return _Status
            End Get
            Set(value As SetupWizardPageStatusEnum)
                ' The event is raised only on a real change, so setting the same status again does
                ' not make a bound page list refresh.
                If Not _Status.Equals(value) Then
                    _Status = value
                    ' The name passed must match the property exactly, or bindings to Status will
                    ' not update.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
                End If
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' For a value with several enum names (Welcome, Entry and LicenseAgreementPage share
            ' one), Enum.ToString may give any of them, so the text shown is not tied to one
            ' alias.
            Return PageType.ToString()
        End Function
    End Class
End Namespace
