''' <summary>Waiting in the tests for what other threads do.</summary>
Friend Module TestWaits
    ''' <summary>Waits up to 10 seconds, looking every 20 ms, for the condition; its last value.</summary>
    Friend Async Function WaitForAsync(condition As Func(Of Boolean)) As Task(Of Boolean)
        Dim until = DateTime.UtcNow.AddSeconds(10)
        While Not condition() AndAlso DateTime.UtcNow < until
            Await Task.Delay(20)
        End While
        Return condition()
    End Function
End Module
