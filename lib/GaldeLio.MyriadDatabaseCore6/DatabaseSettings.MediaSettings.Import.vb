Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class DatabaseSettings
        Partial Public Class MediaSettings
            ''' <summary>File names being imported read "Title - Artist" (else "Artist - Title").</summary>
            Public Property ImportSplitFilenameTitleFirst As Boolean
                Get
                    ' Any nonzero integer reads as True; a missing or unparseable value gives 0,
                    ' so "Artist - Title" is the default.
                    Return _Owner.ReadInteger("Media.ImportSplitFilenameTitleFirst", 0) <> 0
                End Get
                Set(value As Boolean)
                    ' Stored as 1 or 0 so ReadInteger parses it back; station 0 makes it
                    ' database-wide.
                    _Owner.Setting("Media.ImportSplitFilenameTitleFirst", 0) = If(value, 1, 0)
                End Set
            End Property
        End Class
    End Class
End Namespace
