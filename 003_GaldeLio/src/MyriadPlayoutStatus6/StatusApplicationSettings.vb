' Holds the status application's persisted settings, namely the connection list and a comparison
' assembly path. It loads and saves them as indented JSON in a fixed file under the machine-wide
' common application data folder. Reading returns Nothing rather than throwing when the file is
' missing or cannot be read or deserialised. Writing reports any failure as False, so callers must
' handle both outcomes.
Imports Newtonsoft.Json
Imports System.IO
Imports GaldeLio.MyriadPlayoutStatus6.Connection
Imports System.ComponentModel

Namespace MyriadPlayoutStatus6
Public Class StatusApplicationSettings
	Implements INotifyPropertyChanged

#Region "INotifyPropertyChange Implementation"
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Protected Friend Sub NotifyPropertyChanged(propName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub
#End Region

    Private _Connections As List(Of Connection.Settings)
    Public Property ConnectionSettings As List(Of Settings)
        Get
            ' Lazily creating the list means the getter never returns Nothing, even after
            ' deserialising JSON that lacks the property or sets it to null.
            If Me._Connections Is Nothing Then
                Me._Connections = New List(Of Settings)
            End If
            Return Me._Connections
        End Get
        Set(value As List(Of Settings))
            If Me._Connections Is Nothing OrElse Not Me._Connections.Equals(value) Then
                Me._Connections = value
                Me.NotifyPropertyChanged(NameOf(Me.ConnectionSettings))
            End If
        End Set
    End Property

#Region "Combare Assembly Settings"
    Private _ComparisonAssemblyPath As String
    Public Property ComparisonAssemblyPath As String
        Get
            Return Me._ComparisonAssemblyPath
        End Get
        Set(value As String)
            If Me._ComparisonAssemblyPath Is Nothing OrElse Not Me._ComparisonAssemblyPath.Equals(value) Then
                Me._ComparisonAssemblyPath = value
                Me.NotifyPropertyChanged(NameOf(Me.ComparisonAssemblyPath))
            End If
        End Set
    End Property
#End Region

    Private Shared Function GetSettingsFilename() As String
		Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "GaldeLio", "Profiles", "Profile1", "Myriad v6", "StatusSettings.json")

	End Function

	Public Shared Function ReadFromSettingsFile() As StatusApplicationSettings
		Dim Filename As String = GetSettingsFilename()
		If CheckFileExists(Filename) Then
			Try
				Dim rdr As String = File.ReadAllText(Filename)
				Return JsonConvert.DeserializeObject(Of StatusApplicationSettings)(rdr)
			Catch ex As Exception
				'ignore exception - assume that it's an old container, or we cannot read the file
			End Try
		End If

		Return Nothing
	End Function

	Public Function WriteSettingsToFile() As Boolean
		Try
			Dim Filename As String = GetSettingsFilename()
			' Creating the directory first is needed on the first save, when the folder chain may
			' not exist yet. CreateDirectory does nothing if the folder is already there.
			Directory.CreateDirectory(Path.GetDirectoryName(Filename))
			' Json.NET writes the public properties, so the file holds ConnectionSettings and
			' ComparisonAssemblyPath.
			Dim wrt As String = JsonConvert.SerializeObject(Me, Formatting.Indented)
			File.WriteAllText(Filename, wrt)
			Return True
		Catch ex As Exception
			Return False 'ignore error
		End Try
	End Function
End Class
End Namespace
