Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class MyriadMedia
        ''' <summary>What was done to the database's media.</summary>
        Public MustInherit Class MyriadMediaEventArgsBase
            Inherits EventArgs

            ''' <summary>
            ''' Flags lets the actions combine, e.g. UpdatedMedia Or BatchChanged gives 5.
            ''' </summary>
            <Flags>
            Public Enum ActionFlags
                None = 0
                UpdatedMedia = 1
                UpdatedMusicalCategories = 2
                BatchChanged = 4
            End Enum

            ''' <summary>
            ''' Set only by the constructor, which is Protected, so only derived arg types can
            ''' choose an action.
            ''' </summary>
            Public ReadOnly Property Action As ActionFlags

            Protected Sub New(action As ActionFlags)
                Me.Action = action
            End Sub
        End Class

        ''' <summary>An action on the database's media, with the Media IDs it touched.</summary>
        Public Class MyriadMediaActionEventArgs
            Inherits MyriadMediaEventArgsBase

            Public ReadOnly Property MediaIds As List(Of Integer)

            Public Sub New(action As ActionFlags, mediaIds As List(Of Integer))
                MyBase.New(action)
                ' The caller's list is stored by reference, so later changes to that list show
                ' through these args.
                Me.MediaIds = mediaIds
            End Sub
        End Class

        ''' <summary>
        ''' Handlers receive the MyriadMedia instance itself, typed as such, plus args carrying the
        ''' action and affected Media IDs.
        ''' </summary>
        Public Event ActionEvent(sender As MyriadMedia, e As MyriadMediaActionEventArgs)
    End Class
End Namespace
