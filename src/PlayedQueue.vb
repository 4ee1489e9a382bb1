Option Explicit On

Public Class PlayedQueue
    Inherits Queue(Of Dictionary(Of String, String))

    Private ReadOnly _maxSize As Integer

    Public Sub New(maxSize As Integer)
        MyBase.New()
        _maxSize = maxSize
    End Sub

    ''' <summary>
    ''' Oldest entries are dequeued until Count is at most _maxSize. With maxSize 3, a fourth item
    ''' drops the first one added.
    ''' </summary>
    Public Overloads Sub Enqueue(item As Dictionary(Of String, String))
        MyBase.Enqueue(item)

        While Count > _maxSize
            Dequeue()
        End While
    End Sub

    Public Sub RemoveAt(index As Integer)
        If index < 0 OrElse index >= Count Then
            Throw New ArgumentOutOfRangeException("index", "Index must be within the bounds of the Queue.")
        End If

        ' The list copies the queue oldest-first, so index 0 is the oldest entry; the queue is
        ' then cleared and refilled without it.
        Dim items As New List(Of Dictionary(Of String, String))(Me)
        items.RemoveAt(index)

        Clear()
        For Each item As Dictionary(Of String, String) In items
            ' MyBase.Enqueue skips the size trim, which is never needed after a removal.
            MyBase.Enqueue(item)
        Next
    End Sub

End Class
