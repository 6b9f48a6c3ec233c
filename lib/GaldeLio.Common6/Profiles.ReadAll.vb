Imports System.IO

Namespace GaldeLio.Common6
    Partial Public NotInheritable Class Profiles
        ''' <summary>This computer's profiles (the folders beside Profile1's), Profile1 when there are none.</summary>
        Public Shared Function ReadAllProfiles(locationTypes As ProfileDescription.LocationTypeFlags) As List(Of ProfileDescription)
            ' An empty subfolder gives Profile1's own folder, so its parent is the folder that
            ' holds every profile.
            Dim root = Path.GetDirectoryName(GetLocalProfileDirectory("Profile1", ""))
            ' Each subfolder name is taken as a profile, sorted by name. A missing root gives no
            ' names instead of throwing.
            Dim names = If(Directory.Exists(root), Directory.GetDirectories(root).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(n) n).ToList(), New List(Of String))
            If names.Count = 0 Then names.Add("Profile1")
            ' Every profile gets the same locationTypes that were passed in, not a value read for
            ' that profile.
            Return names.Select(Function(n) New ProfileDescription With {.Name = n, .LocationType = locationTypes}).ToList()
        End Function
    End Class
End Namespace
