' Declares the delegate signatures that SyncProviderBase uses for its notifications about item
' deletion, item sync, log text, start and stop. The three item and log handlers carry an
' AppLogItemStruct describing the entry, while start and stop carry plain EventArgs.
Option Strict On
Option Explicit On
Option Infer Off
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DatabaseCommon
Imports GaldeLio.Common6.Directory
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.ADO
Imports GaldeLio.MyriadDatabaseCore6.ADO.Models
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6
Imports GaldeLio.MyriadSyncCore6
Imports GaldeLio.Multimedia6
Imports GaldeLio.Multimedia6.Thumbnails


Partial Public MustInherit Class SyncProviderBase
	Implements IDisposable, ComponentModel.INotifyPropertyChanged

	''' <summary>
	''' Deleted and synced items are reported through the same AppLogItemStruct shape that log text
	''' uses.
	''' </summary>
	Public Delegate Sub ItemDeletedEventHandler(sender As Object, logItem As AppLogItemStruct)
	Public Delegate Sub ItemSyncedEventHandler(sender As Object, logItem As AppLogItemStruct)
	Public Delegate Sub LogTextEventHandler(sender As Object, item As AppLogItemStruct)
	Public Delegate Sub StartedEventHandler(sender As Object, e As EventArgs)
	Public Delegate Sub StoppedEventHandler(sender As Object, e As EventArgs)

End Class
