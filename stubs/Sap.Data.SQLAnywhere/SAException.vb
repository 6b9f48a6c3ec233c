' Stand-in for Sap.Data.SQLAnywhere.SAException: the error a SQL Anywhere call fails with.
Namespace Sap.Data.SQLAnywhere
    Public Class SAException
        Inherits Global.System.Data.Common.DbException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
