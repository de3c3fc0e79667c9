Imports System.IO
Imports Microsoft.Win32
Imports MT940Parser

''' <summary>
''' Each test wraps Program in Using, so the window closes and Root is deleted even after a failed
''' assertion; Ui's assembly attribute runs the tests one at a time over the shared settings.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartShowsLoadingThenTrialThenScans()
        Using p = New Program().Open()
            ' Exactly the first three status lines, in order; the trial starts fresh because the
            ' constructor deleted the licence file, and the scan must count three sample files.
            Assert.Equal({"Loading ...", "Trial has 30 days to expire.", "Found 3 MT940 files in folder."}, p.Lines.Take(3))
            Assert.True(File.Exists(LegacyIP.LicenceFile))
            ' The trial start is stamped as today's OLE Automation date text, the same format the
            ' constructor uses for UpdateCheck.
            Assert.Equal(CStr(Date.Today.ToOADate), Program.Settings.prodStrap)
            Assert.True(Ui.Run(Function() p.Form.Button2.Enabled AndAlso p.Form.FileSystemWatcher1.Path = p.Scan))
        End Using
    End Sub

    <Fact>
    Public Sub ExpiredTrialDisablesTheWindowAndScansNothing()
        Using p As New Program()
            ' 31 days back is one day past the 30-day trial; it is set before Open, so the start
            ' reads it.
            Program.Settings.prodStrap = CStr(Date.Today.AddDays(-31).ToOADate)
            p.Open("30 day trial expired.")
            ' Open returns as soon as the expired line appears, so this pause gives any scan time
            ' to add rows before the grid is checked for none.
            Threading.Thread.Sleep(1500)
            Assert.Empty(p.Rows())
            Assert.False(Ui.Run(Function() p.Form.Button2.Enabled OrElse p.Form.LinkLabel1.Enabled OrElse p.Form.FileSystemWatcher1.EnableRaisingEvents))
        End Using
    End Sub

    <Fact>
    Public Sub FirstStartFallsBackToDocumentsAndAsksForSaveFolders()
        Using p As New Program(False)
            ' Documents under Root, because USERPROFILE now points at Root.
            Dim documents = Path.Combine(p.Root, "Documents")
            Directory.CreateDirectory(documents)
            File.Copy(Path.Combine(Ui.Samples(), "one-account.sta"), Path.Combine(documents, "one-account.sta"))
            ' Empty scan and QIF folders mimic a first start; Ui.Folder makes the answerer pick
            ' p.Qif in the folder dialog.
            Program.Settings.scanfolder = String.Empty
            Program.Settings.QIFuserDir = String.Empty
            Ui.Folder = p.Qif
            p.Open()
            Assert.Equal(documents, Program.Settings.scanfolder)
            Assert.Equal(p.Qif, Program.Settings.QIFuserDir)
            Assert.Contains(Ui.Boxes, Function(b) b.Contains("Folder to save QIF files."))
            ' The single sample copied into Documents gives exactly one row, which shows that the
            ' fallback folder was scanned.
            Assert.Single(p.Rows())
        End Using
    End Sub

    <Fact>
    Public Sub ControlledFolderAccessAsksAgainForASaveFolderUnderDocuments()
        ' The policy key is created under LocalMachine below and deleted in Finally.
        Const policy = "SOFTWARE\Policies\Microsoft\Windows Defender\Windows Defender Exploit Guard\Controlled Folder Access"
        Using p As New Program(False)
            Dim underDocuments = Path.Combine(p.Root, "Documents", "OFX")
            Directory.CreateDirectory(underDocuments)
            Program.Settings.OFXuserDir = underDocuments
            ' Group policy stores the switch as a DWORD.
            Registry.LocalMachine.CreateSubKey(policy).SetValue("EnableControlledFolderAccess", 1, RegistryValueKind.DWord)
            Try
                ' No is given to the question about the OFX location; the test then expects the
                ' OFX folder to become the system Temp folder while the QIF folder keeps its
                ' preset.
                Ui.Answer = DialogResult.No
                p.Open()
                Assert.Contains(Ui.Boxes, Function(b) b.StartsWith("Location to save OFX files"))
                Assert.Equal(FileIO.SpecialDirectories.Temp, Program.Settings.OFXuserDir)
                Assert.Equal(p.Qif, Program.Settings.QIFuserDir)
            Finally
                ' Runs even after a failed assertion; False means a missing key raises no error.
                Registry.LocalMachine.DeleteSubKeyTree(policy, False)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub F3CreatesEachMissingSaveFolderAndKeepsIt()
        Using p = New Program().Open()
            ' Neither folder exists yet, so F3 has to create both.
            Dim newOfx = Path.Combine(p.Root, "new-ofx"), newQif = Path.Combine(p.Root, "new-qif")
            Program.Settings.OFXuserDir = newOfx
            Program.Settings.QIFuserDir = newQif
            ' Calls the private key handler directly on the UI thread with F3.
            Ui.CallPrivate(p.Form, "Form1_KeyDown", p.Form, New KeyEventArgs(Keys.F3))
            Assert.True(Ui.WaitFor(Function() Directory.Exists(newOfx) AndAlso Directory.Exists(newQif)))
            Assert.Equal(newOfx, Program.Settings.OFXuserDir)
            Assert.Equal(newQif, Program.Settings.QIFuserDir)
        End Using
    End Sub

    <Fact>
    Public Sub DraggingMovesTheWindowAndButton1ClosesIt()
        Using p = New Program().Open()
            Dim before = Ui.Run(Function() p.Form.Location)
            Ui.Run(Sub()
                       ' Mouse down at (10,10) and a move to (15,12) shift the window by (5,2),
                       ' which the assertion below adds to the old Location.
                       p.Form.MoveForm_MouseDown(p.Form, New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
                       p.Form.MoveForm_MouseMove(p.Form, New MouseEventArgs(MouseButtons.Left, 0, 15, 12, 0))
                       p.Form.MoveForm_MouseUp(p.Form, New MouseEventArgs(MouseButtons.Left, 1, 15, 12, 0))
                   End Sub)
            Assert.Equal(before + New Drawing.Size(5, 2), Ui.Run(Function() p.Form.Location))
            Ui.Run(Sub() p.Form.Button1.PerformClick())
            ' Button1 closes and disposes the window before Program.Dispose runs.
            Assert.True(Ui.WaitFor(Function() p.Form.IsDisposed))
        End Using
    End Sub

    <Fact>
    Public Sub F6OpensTheLicenceDialogWhichRefusesEmptyAndWrongKeys()
        Using p = New Program().Open()
            ' Post instead of Run, because F6 opens a modal dialog that Run would wait on; the
            ' answerer skips Validation, so the dialog stays open for the test.
            Ui.Post(Sub() Ui.CallPrivate(p.Form, "Form1_KeyDown", p.Form, New KeyEventArgs(Keys.F6)))
            Assert.True(Ui.WaitFor(Function() Application.OpenForms.OfType(Of Validation).Any(Function(v) v.Visible)))
            Dim dialog = Ui.Run(Function() Application.OpenForms.OfType(Of Validation).First())
            ' An empty key must give "Please enter" and a 32-character hex key "not valid"; after
            ' each try the licence file must still be empty.
            For Each key In {"", "0123456789abcdef0123456789abcdef"}
                Dim shown = Ui.Run(Function()
                                       dialog.KeyBox.Text = key
                                       dialog.ValidateButton.PerformClick()
                                       Return dialog.MessageLabel.Text
                                   End Function)
                Assert.Contains(If(key = "", "Please enter", "not valid"), shown)
                Assert.Equal(String.Empty, File.ReadAllText(LegacyIP.LicenceFile))
            Next
            Assert.Contains("can't be read", Ui.Run(Function() dialog.FingerprintBox.Text))
            ' Closing the dialog lets the posted F6 handler return.
            Ui.Run(Sub() dialog.Close())
        End Using
    End Sub
End Class
