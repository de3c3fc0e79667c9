Imports System.IO
Imports System.Reflection
Imports System.Threading

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's windows on one UI thread with its own message loop, as the program's Main
''' does, and answers the modal boxes they open: message boxes with Answer, folder dialogs with
''' Folder (Nothing cancels). The answers come from a timer of their own, so a box is answered
''' also while the UI thread waits for it.
''' </summary>
Friend NotInheritable Class Ui
    Private Shared ReadOnly marshal As Control = StartThread()
    Public Shared ReadOnly Boxes As New Concurrent.ConcurrentQueue(Of String)
    Public Shared Answer As DialogResult = DialogResult.OK
    Public Shared Folder As String = Nothing
    Private Shared ReadOnly answerer As New System.Threading.Timer(AddressOf AnswerModals, Nothing, 100, 100)

    Private Shared Function StartThread() As Control
        Dim made As Control = Nothing
        Dim ready As New ManualResetEventSlim()
        Dim t As New Thread(Sub()
                                made = New Control()
                                made.CreateControl()
                                Dim h = made.Handle
                                ready.Set()
                                Application.Run()
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        ready.Wait()
        Return made
    End Function

    ''' <summary>
    ''' Hands each open modal box to its own thread to be answered.
    ''' </summary>
    Private Shared Sub AnswerModals(state As Object)
        Try
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If f.Modal AndAlso Not TypeOf f Is MT940Parser.Validation Then f.BeginInvoke(Sub() AnswerModal(f))
            Next
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Mono's message box keeps its text in msgbox_text; its folder dialog is a form whose owner
    ''' field is the FolderBrowserDialog shown.
    ''' </summary>
    Private Shared Sub AnswerModal(f As Form)
        If Not f.Modal OrElse f.DialogResult <> DialogResult.None Then Return
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Boxes.Enqueue($"{f.Text}: {f.GetType().GetField("msgbox_text", flags)?.GetValue(f)}")
        Dim dialog = TryCast(f.GetType().GetField("owner", flags)?.GetValue(f), FolderBrowserDialog)
        If dialog Is Nothing Then
            f.DialogResult = Answer
        ElseIf Folder IsNot Nothing Then
            dialog.SelectedPath = Folder
            f.DialogResult = DialogResult.OK
        Else
            f.DialogResult = DialogResult.Cancel
        End If
    End Sub

    Public Shared Function Run(Of T)(f As Func(Of T)) As T
        Return DirectCast(marshal.Invoke(f), T)
    End Function

    Public Shared Sub Run(a As Action)
        marshal.Invoke(a)
    End Sub

    ''' <summary>
    ''' Queues a call on the UI thread without waiting, for calls that open a modal window.
    ''' </summary>
    Public Shared Sub Post(a As Action)
        marshal.BeginInvoke(a)
    End Sub

    ''' <summary>
    ''' Waits, up to the given seconds, until cond (run on the UI thread) is true.
    ''' </summary>
    Public Shared Function WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        Do
            If Run(cond) Then Return True
            Thread.Sleep(100)
        Loop While Date.Now < until
        Return False
    End Function

    ''' <summary>
    ''' Calls a private member of the form on the UI thread.
    ''' </summary>
    Public Shared Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Return Run(Function() target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, args))
    End Function

    ''' <summary>
    ''' The nearest folder at or above the tests' output folder that holds the given path.
    ''' </summary>
    Public Shared Function Find(relative As String) As String
        Dim d = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(d, relative))
            d = Path.GetDirectoryName(d)
        Loop
        Return Path.Combine(d, relative)
    End Function

    Public Shared Function Samples() As String
        Return Find(Path.Combine("shared", "samples"))
    End Function
End Class
