' Stand-in for NetSparkle's enums, configuration, signature check and WPF window factory (NetSparkle
' is not served): only the members the playout program names.
Imports System.Windows
Imports System.Windows.Media
Imports NetSparkleUpdater.Interfaces

Namespace NetSparkleUpdater.Enums
    Public Enum UpdateStatus
        UpdateAvailable
        UpdateNotAvailable
    End Enum

    Public Enum SecurityMode
        UseIfPossible
    End Enum
End Namespace

Namespace NetSparkleUpdater.Interfaces
    Public Interface IAssemblyAccessor
    End Interface

    Public Interface ISignatureVerifier
    End Interface

    Public Interface IUIFactory
    End Interface
End Namespace

Namespace NetSparkleUpdater.AssemblyAccessors
    Public Class AssemblyReflectionAccessor
        Implements IAssemblyAccessor

        Public Sub New(assemblyName As String)
        End Sub
    End Class
End Namespace

Namespace NetSparkleUpdater.Configurations
    Public MustInherit Class Configuration
    End Class

    ''' <summary>Where the updater keeps its state; the program names the registry key.</summary>
    Public MustInherit Class RegistryConfiguration
        Inherits Configuration

        Public Sub New(assemblyAccessor As IAssemblyAccessor)
        End Sub

        Public MustOverride Function BuildRegistryPath() As String
    End Class
End Namespace

Namespace NetSparkleUpdater.SignatureVerifiers
    Public Class DSAChecker
        Implements ISignatureVerifier

        Public Sub New(mode As Enums.SecurityMode)
        End Sub
    End Class
End Namespace

Namespace NetSparkleUpdater.UI.WPF
    Public Class UIFactory
        Implements IUIFactory

        Public Sub New(applicationIcon As ImageSource)
        End Sub

        ''' <summary>Called with each updater window once it is made.</summary>
        Public Property ProcessWindowAfterInit As Action(Of Window)
    End Class
End Namespace
