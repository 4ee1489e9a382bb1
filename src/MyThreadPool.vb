Imports System.Threading

''' <summary>
''' Runs queued work in queue order on at most MaxThreads worker threads. A worker that has waited
''' IdleTimeThreshold seconds with nothing to do ends; the next QueueWork starts a new one.
''' </summary>
Public Class MyThreadPool
    Public MaxThreads As Integer = 1
    Public IdleTimeThreshold As Integer = 30
    Private ReadOnly _queue As New Queue(Of KeyValuePair(Of Object, WaitCallback))
    Private _workers As Integer = 0
    Private _shutdown As Boolean = False

    Public Sub QueueWork(state As Object, callback As WaitCallback)
        SyncLock _queue
            If _shutdown Then Return
            _queue.Enqueue(New KeyValuePair(Of Object, WaitCallback)(state, callback))
            If _workers < MaxThreads Then
                _workers += 1
                Dim worker As New Thread(AddressOf Work) With {.IsBackground = True}
                worker.Start()
            End If
            Monitor.Pulse(_queue)
        End SyncLock
    End Sub

    Private Sub Work()
        Do
            Dim item As KeyValuePair(Of Object, WaitCallback)
            SyncLock _queue
                While _queue.Count = 0
                    If _shutdown OrElse (Not Monitor.Wait(_queue, IdleTimeThreshold * 1000) AndAlso _queue.Count = 0) Then
                        _workers -= 1
                        Return
                    End If
                End While
                item = _queue.Dequeue()
            End SyncLock
            Try
                item.Value.Invoke(item.Key)
            Catch ex As Exception
                logger.Error("MyThreadPool work item failed", ex)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Drops the work not yet started and lets the workers end; the running item finishes.
    ''' </summary>
    Public Sub Shutdown()
        SyncLock _queue
            _shutdown = True
            _queue.Clear()
            Monitor.PulseAll(_queue)
        End SyncLock
    End Sub
End Class
