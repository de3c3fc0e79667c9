Imports System.IO
Imports Microsoft.Win32
Imports Windows.Services.Store

''' <summary>
''' Packaged mode: the kernel32 stand-in answers as for a packaged process while PACKAGE_FULL_NAME
''' is set.
''' </summary>
Public Class StoreTests

    <Fact>
    Public Sub UnpaidStoreDisablesTheWindowAndF8TestsIntoDownloads()
        Using p As New Program()
            ' Cleared in Finally, so later tests run unpackaged.
            Environment.SetEnvironmentVariable("PACKAGE_FULL_NAME", "MT940Parser_2.0.1.0_x64__test")
            Try
                p.Open("Store Licensing inactive.")
                ' The same text must also come up as a message box, which the answerer records in
                ' Boxes.
                Assert.True(Ui.WaitFor(Function() Ui.Boxes.Any(Function(b) b.StartsWith("Store Licensing inactive."))))
                Assert.False(Ui.Run(Function() p.Form.Button2.Enabled OrElse p.Form.LinkLabel1.Enabled))
                ' F8 turns on testing mode; the test then expects one-account.ofx in Downloads
                ' under Root and showtoast set to today's date text.
                Ui.CallPrivate(p.Form, "Form1_KeyDown", p.Form, New KeyEventArgs(Keys.F8))
                Assert.True(Ui.WaitFor(Function() p.Lines.Contains("Win Store testing mode.")))
                p.Out(Path.Combine(p.Root, "Downloads"), "one-account.ofx")
                Assert.Equal(CStr(Date.Today.ToOADate), Program.Settings.showtoast)
            Finally
                Environment.SetEnvironmentVariable("PACKAGE_FULL_NAME", Nothing)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ActiveStoreLicenceConvertsTheScanFolderIntoDownloads()
        Using p As New Program()
            Environment.SetEnvironmentVariable("PACKAGE_FULL_NAME", "MT940Parser_2.0.1.0_x64__test")
            ' Turns on an active test licence, which Finally turns off again.
            StoreContext.SetTestLicense(True, False, Nothing)
            Program.Settings.SaveFileType = "QIF"
            ' An empty OFX folder tests the rule checked below, that an unset save folder becomes
            ' Downloads.
            Program.Settings.OFXuserDir = String.Empty
            ' Registers a .qif file type with an open command in ClassesRoot; both keys are
            ' removed in Finally.
            Registry.ClassesRoot.CreateSubKey(".qif").SetValue("", "Ledger.qif")
            Registry.ClassesRoot.CreateSubKey("Ledger.qif\shell\open\command").SetValue("", """/opt/ledger/ledger.bin"" ""%1""")
            Try
                p.Open()
                Assert.Contains("Product is Licensed in MS Store", p.Lines)
                Dim downloads = Path.Combine(p.Root, "Downloads")
                ' QIF output goes to Downloads, and the QIF folder stays empty.
                Assert.Contains("!Type:Bank", p.Out(downloads, "two-accounts.qif"))
                Assert.Empty(Directory.GetFiles(p.Qif))
                ' An unset save folder becomes the Downloads folder itself.
                Assert.Equal(downloads, Program.Settings.OFXuserDir)

                ' Notify opens the saved file only, not a namesake in the QIF folder.
                Ui.Run(Sub() p.Form.OFXCheck.Checked = True)
                ' A new file in the watched scan folder is converted without a click, and with
                ' OFXCheck checked the saved file is then opened.
                File.Copy(Path.Combine(Ui.Samples(), "one-account.sta"), Path.Combine(p.Scan, "new.sta"))
                p.Out(downloads, "new.qif")
                ' Allows time for the row status and any "Error launching file" line to appear
                ' before both are checked.
                Threading.Thread.Sleep(2000)
                Assert.Contains(p.Rows(), Function(r) r.StartsWith("new.sta|") AndAlso r.EndsWith("|OK. QIF file new.qif saved."))
                Assert.DoesNotContain(p.Lines, Function(l) l.StartsWith("Error launching file"))
            Finally
                Registry.ClassesRoot.DeleteSubKeyTree(".qif", False)
                Registry.ClassesRoot.DeleteSubKeyTree("Ledger.qif", False)
                StoreContext.SetTestLicense(False, False, Nothing)
                Environment.SetEnvironmentVariable("PACKAGE_FULL_NAME", Nothing)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PackagedButton2ScansThePickedFolderAndKeepsItOnCancel()
        Using p As New Program()
            Environment.SetEnvironmentVariable("PACKAGE_FULL_NAME", "MT940Parser_2.0.1.0_x64__test")
            StoreContext.SetTestLicense(True, False, Nothing)
            Dim other = Path.Combine(p.Root, "other")
            Directory.CreateDirectory(other)
            ' Saved as picked.sta in a separate folder, so the rows show which folder was scanned.
            File.Copy(Path.Combine(Ui.Samples(), "one-account.sta"), Path.Combine(other, "picked.sta"))
            Try
                p.Open()
                Ui.Folder = other
                ' Posted, because Button2 opens a modal folder dialog; the answerer selects
                ' `other` in it.
                Ui.Post(Sub() p.Form.Button2.PerformClick())
                Assert.Equal(other, Ui.Run(Function() p.Form.LinkLabel1.Text))
                Assert.Contains("<STMTTRN>", p.Out(Path.Combine(p.Root, "Downloads"), "picked.ofx"))
                ' Waits for the background work to finish, so the rows hold the complete scan of
                ' `other`.
                Assert.True(Ui.WaitFor(Function() Not p.Form.BackgroundWorker1.IsBusy))
                Assert.Equal({"picked.sta"}, p.Rows().Select(Function(r) r.Split("|"c)(0)))

                ' The answerer records every modal it answers, folder dialogs included, so a
                ' cancel must add exactly one entry and leave the scan folder unchanged.
                Dim shown = Ui.Boxes.Count
                Ui.Folder = Nothing
                Ui.Post(Sub() p.Form.Button2.PerformClick())
                Assert.Equal(other, Ui.Run(Function() p.Form.LinkLabel1.Text))
                Assert.Equal(shown + 1, Ui.Boxes.Count)
                Assert.Equal(other, Program.Settings.scanfolder)
            Finally
                StoreContext.SetTestLicense(False, False, Nothing)
                Environment.SetEnvironmentVariable("PACKAGE_FULL_NAME", Nothing)
            End Try
        End Using
    End Sub
End Class
