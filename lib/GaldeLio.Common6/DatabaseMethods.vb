Imports System.Data
Imports System.Data.Common
Imports System.Globalization

Namespace GaldeLio.Common6
    ''' <summary>
    ''' Helpers for reading database values: typed reads that fall back to a default, settings
    ''' tables, retried scalar queries and table checks.
    ''' </summary>
    Public Module DatabaseMethods

        ''' <summary>
        ''' The value of the named column converted to T, or defaultValue when the column is
        ''' missing, NULL or can't be converted.
        ''' </summary>
        Public Function SafeItem(Of T)(record As IDataRecord, columnName As String, defaultValue As T) As T
            If record Is Nothing Then Return defaultValue
            For i = 0 To record.FieldCount - 1
                If String.Equals(record.GetName(i), columnName, StringComparison.OrdinalIgnoreCase) Then
                    Return ConvertValue(record.GetValue(i), defaultValue)
                End If
            Next
            Return defaultValue
        End Function

        ''' <summary>
        ''' Reads one setting from a table of key/value rows: the key column is the table's primary
        ''' key (else its first column) and the value is the first other column.
        ''' </summary>
        Public Function ReadSettingFromDataTable(Of T)(table As DataTable, key As String, defaultValue As T) As T
            If table Is Nothing OrElse table.Columns.Count < 2 Then Return defaultValue
            Dim keyColumn = If(table.PrimaryKey.Length = 1, table.PrimaryKey(0), table.Columns(0))
            Dim valueColumn = table.Columns.Cast(Of DataColumn).First(Function(c) c IsNot keyColumn)
            For Each row As DataRow In table.Rows
                If String.Equals(Convert.ToString(row(keyColumn), CultureInfo.InvariantCulture), key, StringComparison.OrdinalIgnoreCase) Then
                    Return ConvertValue(row(valueColumn), defaultValue)
                End If
            Next
            Return defaultValue
        End Function

        Private Function ConvertValue(Of T)(value As Object, defaultValue As T) As T
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return defaultValue
            If TypeOf value Is T Then Return DirectCast(value, T)
            Dim target = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
            Try
                If target.IsEnum Then
                    Dim text = Convert.ToString(value, CultureInfo.InvariantCulture).Trim
                    Dim number As Long
                    If Long.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then Return CType([Enum].ToObject(target, number), T)
                    Return CType([Enum].Parse(target, text, True), T)
                End If
                If target Is GetType(Boolean) AndAlso TypeOf value Is String Then
                    Dim number As Double
                    If Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return CType(CObj(number <> 0), T)
                End If
                Return CType(Convert.ChangeType(value, target, CultureInfo.InvariantCulture), T)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
                Return defaultValue
            End Try
        End Function

        ''' <summary>
        ''' ExecuteScalar, tried again up to retries times after a database error, waiting
        ''' delayMilliseconds between tries; the last error is thrown.
        ''' </summary>
        Public Function ExecuteScalarRetry(command As IDbCommand, retries As Integer, delayMilliseconds As Integer) As Object
            For attempt = 0 To retries
                Try
                    Return command.ExecuteScalar()
                Catch ex As DbException When attempt < retries
                    Append($"ExecuteScalarRetry attempt {attempt + 1} failed: {ex.Message}")
                    Threading.Thread.Sleep(delayMilliseconds)
                End Try
            Next
            Return Nothing
        End Function

        ''' <summary>True when the connection's database holds the named table.</summary>
        Public Function CheckTableExists(connection As DbConnection, tableName As String, transaction As DbTransaction, silentMode As Boolean) As Boolean
            Try
                Using command = connection.CreateCommand()
                    command.Transaction = transaction
                    command.CommandText = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @TableName"
                    Dim parameter = command.CreateParameter()
                    parameter.ParameterName = "@TableName"
                    parameter.Value = tableName
                    command.Parameters.Add(parameter)
                    Return Convert.ToInt32(command.ExecuteScalar()) > 0
                End Using
            Catch ex As DbException
                ReportError($"checking whether the table '{tableName}' exists", ex, silentMode)
                Return False
            End Try
        End Function
    End Module
End Namespace
