' Stand-in for Sap.Data.SQLAnywhere.SAConnection. No SQL Anywhere server or client can be had
' here, so opening a connection fails with an SAException, as the real provider does when no
' server answers.
Imports System.Data
Imports System.Data.Common

Namespace Sap.Data.SQLAnywhere
    Public Class SAConnection
        Inherits DbConnection

        Private _State As ConnectionState = ConnectionState.Closed

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
        Public Overrides ReadOnly Property Database As String = ""
        Public Overrides ReadOnly Property DataSource As String = ""
        Public Overrides ReadOnly Property ServerVersion As String = ""

        ''' <summary>
        ''' This stays Closed here, because Open never succeeds; the real provider reports Open once
        ''' a server answers.
        ''' </summary>
        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return _State
            End Get
        End Property

        Public Overrides Sub Open()
            Throw New SAException("Database server not found: no SQL Anywhere server can be reached from this computer")
        End Sub

        Public Overrides Sub Close()
            _State = ConnectionState.Closed
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New SAException("Not connected")
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Throw New SAException("Not connected")
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SACommand("", Me)
        End Function
    End Class
End Namespace
