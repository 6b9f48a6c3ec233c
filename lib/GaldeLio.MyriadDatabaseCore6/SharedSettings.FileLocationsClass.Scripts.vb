Imports System.IO

Namespace GaldeLio.MyriadDatabaseCore6
    Partial Public Class SharedSettings
        Partial Public Class FileLocationsClass
            ''' <summary>The live read scripts' folder, below the data folder.</summary>
            Public ReadOnly Property Scripts As String
                Get
                    Return Path.Combine(Data, "Scripts")
                End Get
            End Property
        End Class
    End Class
End Namespace
