Imports System.Threading

''' <summary>
''' The status line queue. Messages from any thread are raised through LabelQueue one at a time,
''' in the order queued, on the thread that created the queue; each stays shown about a second
''' before the next waiting one replaces it.
''' </summary>
Public Class LabelMSGQ
    Public Event LabelQueue(sender As Object, e As String)

    Private ReadOnly waiting As New Queue(Of String)
    Private ReadOnly context As SynchronizationContext = If(SynchronizationContext.Current, New SynchronizationContext())
    Private showing As Boolean = False

    Public Sub AddItem(text As String)
        Me.Enqueue(text, False)
    End Sub

    ''' <summary>
    ''' Drops the messages still waiting, so text is the next one shown.
    ''' </summary>
    Public Sub PushLast(text As String)
        Me.Enqueue(text, True)
    End Sub

    Private Sub Enqueue(text As String, dropWaiting As Boolean)
        SyncLock Me.waiting
            If dropWaiting Then Me.waiting.Clear()
            Me.waiting.Enqueue(text)
            If Me.showing Then Return
            Me.showing = True
        End SyncLock
        Me.context.Post(AddressOf ShowNext, Nothing)
    End Sub

    Private Sub ShowNext(state As Object)
        Dim text As String
        SyncLock Me.waiting
            If Me.waiting.Count = 0 Then
                Me.showing = False
                Return
            End If
            text = Me.waiting.Dequeue()
        End SyncLock
        RaiseEvent LabelQueue(Me, text)
        Task.Delay(1000).ContinueWith(Sub(t) Me.context.Post(AddressOf ShowNext, Nothing))
    End Sub
End Class
