Imports System.Windows
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.UI

Namespace GaldeLio.MyriadMediaEditorCore6.UI
    ''' <summary>Opening a media item in the media editor.</summary>
    Public Module SmoothEditMethods
        ''' <summary>The editor a media item is opened in.</summary>
        Public Enum EditMediaTypeEnum
            Eddy
        End Enum

        ''' <summary>
        ''' Opens the media item in the media editor over the owner window: read from the database
        ''' given, else the program's primary database. Nothing when the item can't be read.
        ''' </summary>
        Public Async Function EditMediaItemAsync(owner As Window, mediaId As Integer, database As MyriadDatabase, editType As EditMediaTypeEnum, user As MyriadUser) As Task(Of SmoothEditWindow)
            Dim db = If(database, DbCoreUIShared.SharedPrimaryMyriadDatabase)
            If db Is Nothing Then Return Nothing
            Dim item = Await Task.Run(Function() db.Media.ReadItem(mediaId, False))
            If item Is Nothing Then Return Nothing
            Dim editor As New SmoothEditWindow With {.Title = item.ItemTitle, .Owner = owner}
            editor.ViewModel.MediaItem = item
            editor.ViewModel.CurrentUser = user
            Await editor.ViewModel.LoadInformationAsync(db, Nothing, user)
            editor.Show()
            Return editor
        End Function
    End Module
End Namespace
