''' <summary>
''' Pairs a remote file with its local path and two sibling paths, the local name plus ".old" and
''' ".new". The FileInfo objects are only built here, so none of the files has to exist.
''' </summary>
<DebuggerDisplay("RemoteFile: {RemoteFile}")>
Public Class LocalSyncFileToSync
	Public Property RemoteFile As IO.FileInfo
	Public Property LocalFile As IO.FileInfo
	Public Property LocalOLDFile As IO.FileInfo
	Public Property LocalNEWFile As IO.FileInfo

	Public Sub New(remoteFilePath As String, localFilePath As String)
		RemoteFile = New IO.FileInfo(remoteFilePath)
		LocalFile = New IO.FileInfo(localFilePath)
		LocalOLDFile = New IO.FileInfo(localFilePath & ".old")
		LocalNEWFile = New IO.FileInfo(localFilePath & ".new")
	End Sub
End Class
