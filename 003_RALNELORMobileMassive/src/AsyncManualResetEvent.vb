' Awaitable manual-reset signal. Set completes the shared TaskCompletionSource task, which
' releases every current and later waiter until Reset swaps in a fresh source.
Imports System.Threading

Public Class AsyncManualResetEvent
    Private m_tcs As TaskCompletionSource(Of Boolean) = New TaskCompletionSource(Of Boolean)

    Public Function Wait() As Task
        Return m_tcs.Task
    End Function

    Public Sub [Set]()
        m_tcs.TrySetResult(True)
    End Sub

    Public Sub Reset()
        Dim [set] = m_tcs
        ' Retries until the completed source is replaced, rereading it when another thread swapped
        ' it first. A source that is not yet set is left alone.
        While [set].Task.IsCompleted AndAlso Not Interlocked.CompareExchange(m_tcs, New TaskCompletionSource(Of Boolean)(), [set]).Equals([set])
            [set] = m_tcs
        End While
    End Sub

    Public Async Function WaitAsync(timeout As Integer) As Task(Of Boolean)
        Dim waitTask = Wait()
        Return (Await Task.WhenAny(waitTask, Task.Delay(timeout))).Equals(waitTask)
    End Function
End Class
