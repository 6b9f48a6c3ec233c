Imports System.IO

Namespace GaldeLio.Common6
    ''' <summary>
    ''' The profiles of this computer: one folder each under the local application data folder.
    ''' Whether more than one is offered is kept in the registry.
    ''' </summary>
    Public NotInheritable Class Profiles
        Private Const PROFILES_REGISTRY_KEY As String = "SOFTWARE\GaldeLio\Profiles"

        Public Sub New()
        End Sub

        ''' <summary>The profile's local folder, or the named folder within it.</summary>
        Public Shared Function GetLocalProfileDirectory(profileName As String, subFolder As String) As String
            Dim root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio", "Myriad 6", "Profiles", profileName)
            Return If(String.IsNullOrEmpty(subFolder), root, Path.Combine(root, subFolder))
        End Function

        Public Shared Property IsMultiProfilesEnabled As Boolean
            Get
                Return ReadDWord(HiveConstants.HKEY_CURRENT_USER, PROFILES_REGISTRY_KEY, "MultiProfilesEnabled", 0) <> 0
            End Get
            Set(value As Boolean)
                WriteDWord(HiveConstants.HKEY_CURRENT_USER, PROFILES_REGISTRY_KEY, "MultiProfilesEnabled", If(value, 1, 0))
            End Set
        End Property

        Public Shared Function ReadProfile(profileName As String) As ProfileDescription
            Return New ProfileDescription With {.Name = profileName, .LocationType = ProfileDescription.LocationTypeFlags.Local}
        End Function
    End Class
End Namespace
