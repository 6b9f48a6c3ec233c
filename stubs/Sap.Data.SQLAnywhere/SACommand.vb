' Stand-in for Sap.Data.SQLAnywhere.SACommand. Its connection can never be opened here, so
' running it fails with an SAException.
Imports System.Data
Imports System.Data.Common

Namespace Sap.Data.SQLAnywhere
    Public Class SACommand
        Inherits DbCommand

        Public Sub New(commandText As String, connection As SAConnection)
            Me.CommandText = commandText
            DbConnection = connection
        End Sub

        Public Overrides Property CommandText As String
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbConnection As DbConnection
        Protected Overrides Property DbTransaction As DbTransaction
        ''' <summary>
        ''' Unlike the real SACommand, whose Parameters and CreateParameter work without a
        ''' connection, this stub throws an SAException when either is used.
        ''' </summary>
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Throw New SAException("Not connected")
            End Get
        End Property

        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
            Throw New SAException("Not connected")
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Throw New SAException("Not connected")
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Throw New SAException("Not connected")
        End Function

        Protected Overrides Function CreateDbParameter() As DbParameter
            Throw New SAException("Not connected")
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Throw New SAException("Not connected")
        End Function
    End Class
End Namespace
