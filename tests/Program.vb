Imports System.IO
Imports MT940Parser

''' <summary>
''' Opens the program's main window on a fresh trial with its folders in a temporary place, as a
''' user's start does, and records the status lines it shows.
''' </summary>
Friend Class Program
    Implements IDisposable

    ''' <summary>
    ''' Each Program gets its own folder under the temp path, named by a new GUID in "N" format (32
    ''' hex digits, no hyphens), so instances never share files; Scan, Ofx and Qif sit under it, and
    ''' Dispose removes the whole tree.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "mt940-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Scan As String = Path.Combine(Root, "scan")
    Public ReadOnly Ofx As String = Path.Combine(Root, "ofx")
    Public ReadOnly Qif As String = Path.Combine(Root, "qif")
    ''' <summary>
    ''' Filled by the Label1 TextChanged handler on the UI thread and read from the test thread, so
    ''' it is a concurrent queue; it keeps every status text in the order shown, repeats included.
    ''' </summary>
    Public ReadOnly Lines As New Concurrent.ConcurrentQueue(Of String)
    Public Form As Form1

    ''' <summary>
    ''' The shared default settings instance, so a value set by one test stays for the next unless a
    ''' constructor resets it.
    ''' </summary>
    Public Shared ReadOnly Property Settings As Global.MT940Parser.My.MySettings
        Get
            Return Global.MT940Parser.My.MySettings.Default
        End Get
    End Property

    ''' <summary>
    ''' Presets the settings a returning user has; the samples go into the scan folder.
    ''' </summary>
    Public Sub New(Optional withSamples As Boolean = True)
        For Each d In {Scan, Ofx, Qif}
            Directory.CreateDirectory(d)
        Next
        If withSamples Then
            ' File.Copy does not overwrite, which is fine here because Scan was only just created
            ' under a new Root.
            For Each f In Directory.GetFiles(Ui.Samples())
                File.Copy(f, Path.Combine(Scan, Path.GetFileName(f)))
            Next
        End If
        ' Both spellings point at Root, so the Documents and Downloads folders the tests expect
        ' resolve under Root.
        Environment.SetEnvironmentVariable("USERPROFILE", Root)
        Environment.SetEnvironmentVariable("userprofile", Root)
        ' Removing the licence file makes the next Open a first trial start, which StartTests
        ' expects to re-create the file.
        If File.Exists(LegacyIP.LicenceFile) Then File.Delete(LegacyIP.LicenceFile)
        With Settings
            .prodVersion = GetType(Form1).Assembly.GetName().Version.ToString()
            .prodStrap = String.Empty
            ' Today's OLE Automation date as text marks the update check as just done; UpdateTests
            ' move it back to force a check.
            .UpdateCheck = CStr(Date.Today.ToOADate)
            .scanfolder = Scan
            .OFXuserDir = Ofx
            .QIFuserDir = Qif
            .SaveFileType = "OFX"
            .OFXVersion = "202"
            .sgml = String.Empty
            .SaveBoth = False
            .QIFBalances = False
            .showtoast = String.Empty
        End With
        ' Boxes, Answer and Folder are shared in Ui, so boxes and answers left by an earlier test
        ' are cleared here.
        Dim seen As String = Nothing
        While Ui.Boxes.TryDequeue(seen)
        End While
        Ui.Answer = DialogResult.OK
        Ui.Folder = Nothing
    End Sub

    ''' <summary>
    ''' Opens the window and waits for the status line that ends the start.
    ''' </summary>
    Public Function Open(Optional lastLine As String = "Found ") As Program
        ' The handler is attached before Show, so status texts set while the window loads are
        ' recorded too.
        Ui.Run(Sub()
                   Form = New Form1()
                   AddHandler Form.Label1.TextChanged, Sub() Lines.Enqueue(Form.Label1.Text)
                   Form.Show()
               End Sub)
        ' Fails after 30 seconds if no line starts with lastLine; the default "Found " matches the
        ' scan-result line, and the failure message lists every line seen.
        Assert.True(Ui.WaitFor(Function() Lines.Any(Function(l) l.StartsWith(lastLine)), 30), String.Join(" | ", Lines))
        Return Me
    End Function

    Public Function Rows() As List(Of String)
        ' One entry per grid row: cells 1 to 3 joined with "|", read on the UI thread; cell 0 is
        ' skipped.
        Return Ui.Run(Function() Form.DataGridView1.Rows.Cast(Of DataGridViewRow).Select(Function(r) $"{r.Cells(1).Value}|{r.Cells(2).Value}|{r.Cells(3).Value}").ToList())
    End Function

    Public Function Out(folder As String, name As String) As String
        Dim f = Path.Combine(folder, name)
        ' Waits up to Ui.WaitFor's default 20 seconds for a non-empty file, then pauses 300 ms
        ' before reading it; on failure the grid rows are added to the message.
        Assert.True(Ui.WaitFor(Function() File.Exists(f) AndAlso New FileInfo(f).Length > 0), $"{f} not written; {String.Join(" | ", Rows())}")
        Threading.Thread.Sleep(300)
        Return File.ReadAllText(f)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then Ui.Run(Sub() Form.Close())
        ' The wait's result is ignored, so a window that stays open does not fail the test here.
        Ui.WaitFor(Function() Form Is Nothing OrElse Form.IsDisposed, 5)
        Try
            ' An IOException is swallowed, so a locked file leaves the folder behind instead of
            ' failing the test.
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
