Imports System.Threading

''' <summary>
''' Awaitable auto-reset signal. Each Set releases exactly one waiter, oldest first. If nobody is
''' waiting, Set stores a single signal for the next WaitAsync.
''' </summary>
Public Class AsyncAutoResetEvent
    Private ReadOnly waiters As LinkedList(Of TaskCompletionSource(Of Boolean)) _
        = New LinkedList(Of TaskCompletionSource(Of Boolean))

    Private isSignaled As Boolean

    Public Sub New(signaled As Boolean)
        Me.isSignaled = signaled
    End Sub

    Public Sub [Set]()
        Dim toRelease As TaskCompletionSource(Of Boolean) = Nothing

        SyncLock waiters
            If waiters.Count > 0 Then
                ' Signal the first task in the waiters list. This must be done within the lock.
                ' Otherwise, an odd thread interleaving could cause two sequential calls to Set
                ' to release the same waiter.
                toRelease = waiters.First.Value
                waiters.RemoveFirst()

            ElseIf Not isSignaled Then
                ' Atomically signal the next WaitAsync call.
                isSignaled = True
            End If
        End SyncLock

        If toRelease IsNot Nothing Then
            ' The waiter is completed outside the lock so that its continuations do not run while
            ' the lock is held.
            toRelease.SetResult(True)
        End If
    End Sub

    Public Sub Reset()
        Me.isSignaled = False
    End Sub

    Public Async Function WaitAsync(milliseconds As Integer) As Task(Of Boolean)
        Return Await WaitAsync(New TimeSpan(0, 0, 0, 0, milliseconds), CancellationToken.None)
    End Function

    Public Async Function WaitAsync(timeout As TimeSpan) As Task(Of Boolean)
        Return Await WaitAsync(timeout, CancellationToken.None)
    End Function

    Public Async Function WaitAsync(timeout As TimeSpan, cancellationToken As CancellationToken) As Task(Of Boolean)
        Dim completionSource As TaskCompletionSource(Of Boolean)
        SyncLock waiters
            ' Clearing the stored signal here means only one caller can consume it.
            If isSignaled Then
                isSignaled = False
                Return True
            ElseIf timeout = TimeSpan.Zero Then
                Return isSignaled
            Else
                completionSource = New TaskCompletionSource(Of Boolean)()
                waiters.AddLast(completionSource)
            End If
        End SyncLock

        Dim delayTask As Task = Task.Delay(timeout, cancellationToken)
        ' WhenAny does not throw on cancellation. A cancelled token makes the delay task win, so
        ' the result is False unless Set has already released this waiter.
        Dim winner As Task = Await Task.WhenAny(completionSource.Task, delayTask)
        If winner.Id = completionSource.Task.Id Then
            Return True
        Else
            SyncLock waiters
                ' This stops a later Set from spending its release on a caller that already timed
                ' out. A waiter that is no longer listed was already released by Set, so it got
                ' the signal.
                Return Not waiters.Remove(completionSource)
            End SyncLock
        End If
    End Function
End Class
