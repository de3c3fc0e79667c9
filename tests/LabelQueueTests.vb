Imports System.Threading
Imports MT940Parser

Public Class LabelQueueTests

    <Fact>
    Public Sub ShowsLinesInOrderOnItsOwnThreadAndPushLastDropsWaitingOnes()
        Dim shown As New Concurrent.ConcurrentQueue(Of Tuple(Of String, Integer, Date))
        Dim uiThread As Integer = 0
        ' uiThread records the thread the queue is made on; the handler records each shown line
        ' with its thread and time.
        Dim queue = Ui.Run(Function()
                               uiThread = Thread.CurrentThread.ManagedThreadId
                               Dim q As New LabelMSGQ()
                               AddHandler q.LabelQueue, Sub(s, e) shown.Enqueue(Tuple.Create(e, Thread.CurrentThread.ManagedThreadId, Date.Now))
                               Return q
                           End Function)
        Task.Run(Sub()
                     queue.AddItem("1")
                     queue.AddItem("2")
                     queue.AddItem("3")
                 End Sub).Wait()
        Assert.True(Ui.WaitFor(Function() shown.Count = 3))
        Ui.Run(Sub()
                   queue.AddItem("4")
                   queue.AddItem("5")
                   ' PushLast drops 4 and 5, which are still waiting, so 6 is the only line shown
                   ' after 3.
                   queue.PushLast("6")
               End Sub)
        Assert.True(Ui.WaitFor(Function() shown.Count = 4))
        ' The extra 1.5 s shows that 4 and 5 never appear.
        Thread.Sleep(1500)
        Dim lines = shown.ToList()
        Assert.Equal({"1", "2", "3", "6"}, lines.Select(Function(l) l.Item1))
        ' Every line is raised on the queue's own thread, even those added from the pool thread.
        Assert.All(lines, Sub(l) Assert.Equal(uiThread, l.Item2))
        Assert.True((lines(1).Item3 - lines(0).Item3).TotalMilliseconds >= 900)
    End Sub
End Class
