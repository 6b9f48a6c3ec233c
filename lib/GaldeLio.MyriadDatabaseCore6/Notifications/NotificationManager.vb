Imports System.Data.SqlClient
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.Notifications
    ''' <summary>
    ''' The notifications of a Myriad database: the subscriptions (table NotificationSubscriptions)
    ''' and the notifications sent, queued in table NotificationQueue for delivery.
    ''' </summary>
    Partial Public Class NotificationManager
        Private ReadOnly _Database As MyriadDatabase
        ''' <summary>
        ''' Every subscription of every class, loaded by CheckUpdateNotificationCacheFromDbAsync;
        ''' Nothing until the first read succeeds.
        ''' </summary>
        Private _Cache As List(Of Subscription)

        Public ReadOnly Property Storage As NotificationStorage

        Public Sub New(database As MyriadDatabase)
            _Database = database
            Storage = New NotificationStorage(database)
        End Sub

        ''' <summary>Reloads the subscriptions the manager sends to.</summary>
        Public Async Function CheckUpdateNotificationCacheFromDbAsync(force As Boolean, silentMode As Boolean) As Task(Of BooleanResult)
            ' A loaded cache is kept unless a reload is forced, so subscriptions written since
            ' then are not seen until force is True.
            If _Cache IsNot Nothing AndAlso Not force Then Return New BooleanResult(True)
            Dim read = Await Storage.ReadSubscriptionsAsync(NotificationClassEnum.None, Nothing)
            ' A failed read leaves the earlier cache in place and returns the read's failure
            ' message.
            If read.Result Is Nothing Then Return New BooleanResult(False, read.FailOrExceptionMessage)
            _Cache = read.Result
            Return New BooleanResult(True)
        End Function

        ''' <summary>Queues the notification for each subscription of its type that has recipients.</summary>
        Public Async Function SendNotificationAsync(notificationType As NotificationTypeEnum, notificationReference As String, params As NotificationParams) As Task(Of BooleanResult)
            Try
                ' The reload's result is not checked here; when no subscriptions have ever been
                ' loaded, the empty list below means nothing is queued and success is still
                ' returned.
                Await CheckUpdateNotificationCacheFromDbAsync(False, True)
                ' A subscription matches on its type, needs at least one recipient, and matches
                ' the reference when either side has none. For example, sending with reference "A"
                ' reaches subscriptions with "A" or with no reference, but not those with "B";
                ' sending with no reference reaches every subscription of the type. The query runs
                ' lazily in the For Each below.
                Dim targets = If(_Cache, New List(Of Subscription)).Where(Function(s) s.NotificationType = notificationType AndAlso s.Recipients.Count > 0 AndAlso (notificationReference Is Nothing OrElse s.NotificationReference Is Nothing OrElse s.NotificationReference = notificationReference))
                ' All inserts share one connection but no transaction, so an exception part way
                ' leaves the rows already queued in place.
                Using connection = Await _Database.GetConnectionAsync()
                    For Each target In targets
                        Using command As New SqlCommand("INSERT INTO NotificationQueue (NotificationType, Recipients, Title, SimpleText, LongText, CreatedUtc) VALUES (@NotificationType, @Recipients, @Title, @SimpleText, @LongText, @CreatedUtc)", connection)
                            command.Parameters.AddWithValue("@NotificationType", CInt(notificationType))
                            ' Joined with ";", the separator ReadSubscriptionsAsync splits on.
                            command.Parameters.AddWithValue("@Recipients", String.Join(";", target.Recipients))
                            ' Missing texts are stored as empty strings rather than NULL.
                            command.Parameters.AddWithValue("@Title", If(params.Title, ""))
                            command.Parameters.AddWithValue("@SimpleText", If(params.SimpleText, ""))
                            command.Parameters.AddWithValue("@LongText", If(params.LongText, ""))
                            command.Parameters.AddWithValue("@CreatedUtc", Date.UtcNow)
                            Await command.ExecuteNonQueryAsync()
                        End Using
                    Next
                End Using
                Return New BooleanResult(True)
            Catch ex As Exception
                ' Any exception, from the cache read or an insert, comes back as a failed result
                ' and is not reported here.
                Return New BooleanResult(False, ex)
            End Try
        End Function
    End Class

    ''' <summary>The subscriptions kept in table NotificationSubscriptions, one row per recipient list.</summary>
    Public Class NotificationStorage
        Private ReadOnly _Database As MyriadDatabase

        Public Sub New(database As MyriadDatabase)
            _Database = database
        End Sub

        ''' <summary>The subscriptions of one class (None reads all), optionally of one reference.</summary>
        Public Async Function ReadSubscriptionsAsync(notificationClass As NotificationClassEnum, notificationReference As String) As Task(Of ObjectResult(Of List(Of Subscription)))
            ' Reads every row and filters in memory, so the query cost does not shrink with the
            ' filter.
            Try
                Dim result As New List(Of Subscription)
                Using connection = Await _Database.GetConnectionAsync()
                    Using command As New SqlCommand("SELECT NotificationType, NotificationReference, ChannelReference, Recipients FROM NotificationSubscriptions", connection)
                        Using reader = Await command.ExecuteReaderAsync()
                            While Await reader.ReadAsync()
                                ' RemoveEmptyEntries drops empty pieces, so "a;;b" gives two
                                ' recipients and an empty column an empty list, which
                                ' SendNotificationAsync then skips.
                                Dim item As New Subscription With {
                                    .NotificationType = CType(DatabaseMethods.SafeItem(reader, "NotificationType", 0), NotificationTypeEnum),
                                    .NotificationReference = DatabaseMethods.SafeItem(Of String)(reader, "NotificationReference", Nothing),
                                    .ChannelReference = DatabaseMethods.SafeItem(reader, "ChannelReference", ""),
                                    .Recipients = DatabaseMethods.SafeItem(reader, "Recipients", "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries).ToList}
                                ' The class is the type divided by a thousand, so type 1003
                                ' belongs to class 1 (Playout); None reads every class. A
                                ' reference, when given, must equal the subscription's own.
                                If (notificationClass = NotificationClassEnum.None OrElse item.NotificationClass = notificationClass) AndAlso
                                   (notificationReference Is Nothing OrElse item.NotificationReference = notificationReference) Then result.Add(item)
                            End While
                        End Using
                    End Using
                End Using
                Return New ObjectResult(Of List(Of Subscription))(result)
            Catch ex As Exception
                ' The exception travels in the result, where
                ' CheckUpdateNotificationCacheFromDbAsync reads it as FailOrExceptionMessage.
                Return New ObjectResult(Of List(Of Subscription))(ex)
            End Try
        End Function

        ''' <summary>Replaces the stored subscriptions of the class with these.</summary>
        Public Async Function WriteSubscriptionsAsync(notificationClass As NotificationClassEnum, subscriptions As List(Of Subscription), silentMode As Boolean) As Task(Of BooleanResult)
            Try
                ' The delete and the inserts commit together; an exception before Commit disposes
                ' the transaction uncommitted, which rolls it back and leaves the old
                ' subscriptions.
                Using connection = Await _Database.GetConnectionAsync(), transaction = connection.BeginTransaction
                    ' Integer division in SQL, the same mapping as GetNotificationClassForType:
                    ' class 1 deletes types 1000 to 1999.
                    Using command As New SqlCommand("DELETE FROM NotificationSubscriptions WHERE NotificationType / 1000 = @NotificationClass", connection, transaction)
                        command.Parameters.AddWithValue("@NotificationClass", CInt(notificationClass))
                        Await command.ExecuteNonQueryAsync()
                    End Using
                    For Each item In subscriptions
                        Using command As New SqlCommand("INSERT INTO NotificationSubscriptions (NotificationType, NotificationReference, ChannelReference, Recipients) VALUES (@NotificationType, @NotificationReference, @ChannelReference, @Recipients)", connection, transaction)
                            command.Parameters.AddWithValue("@NotificationType", CInt(item.NotificationType))
                            ' CObj gives If a common Object type so that a missing reference is
                            ' stored as NULL.
                            command.Parameters.AddWithValue("@NotificationReference", If(CObj(item.NotificationReference), DBNull.Value))
                            command.Parameters.AddWithValue("@ChannelReference", If(item.ChannelReference, ""))
                            command.Parameters.AddWithValue("@Recipients", String.Join(";", item.Recipients))
                            Await command.ExecuteNonQueryAsync()
                        End Using
                    Next
                    ' NotificationManager's cache is not touched here; it keeps sending to the old
                    ' subscriptions until it is reloaded with force.
                    transaction.Commit()
                End Using
                Return New BooleanResult(True)
            Catch ex As Exception
                ReportError("Writing the notification subscriptions", ex, silentMode)
                Return New BooleanResult(False, ex)
            End Try
        End Function
    End Class
End Namespace
