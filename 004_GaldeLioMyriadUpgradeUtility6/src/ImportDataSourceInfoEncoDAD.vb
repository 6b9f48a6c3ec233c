' Carries the EncoDADDatabase opened by the prompt step to the later import steps, under the fixed
' caption "Enco DAD".
Imports GaldeLio.MyriadDatabaseCore6

Public Class ImportDataSourceInfoEncoDAD : Inherits SourcePlayoutSystemBase.ImportDataSourceInfoBase

#Region "Properties"
  Private _SourceDatabase As EncoDADDatabase

  Public Property SourceDatabase As EncoDADDatabase
    Get
      Return Me._SourceDatabase
    End Get
    Set(value As EncoDADDatabase)

      ' Stored as given, with no change notification.
      Me._SourceDatabase = value

    End Set
  End Property

  Public Overrides ReadOnly Property Caption As String
    Get
      Return "Enco DAD"
    End Get
  End Property

#End Region

End Class
