Imports System.IO
Imports Microsoft.Win32

Public Class OptionsTests

    <Fact>
    Public Sub OptionsAreSavedAndRestored()
        Using p = New Program().Open()
            Ui.Run(Sub()
                       p.Form.RadioButton2.PerformClick()
                       p.Form.RadioButton3.PerformClick()
                       p.Form.CheckBox3.Checked = True
                       p.Form.CheckBox2.Checked = True
                       p.Form.CheckBox1.Checked = True
                       ' Closing the form must save the options.
                       p.Form.Close()
                   End Sub)
            ' Reload reads the stored values back, so the checks below see what was saved, not
            ' what is held in memory.
            Program.Settings.Reload()
            ' The five controls set above map to QIF output, OFX version 102, the SGML option,
            ' SaveBoth and QIFBalances.
            Assert.Equal({"QIF", "102", "Checked"}, {Program.Settings.SaveFileType, Program.Settings.OFXVersion, Program.Settings.sgml})
            Assert.True(Program.Settings.SaveBoth AndAlso Program.Settings.QIFBalances)
            ' Reopening must show every control as it was left.
            p.Open()
            Assert.True(Ui.Run(Function() p.Form.RadioButton2.Checked AndAlso p.Form.RadioButton3.Checked AndAlso p.Form.CheckBox3.Checked AndAlso p.Form.CheckBox1.Checked AndAlso p.Form.CheckBox2.Checked))
        End Using
    End Sub

    <Fact>
    Public Sub NotifyNamesTheAssociatedProgramAndOpensEachWrittenFile()
        Try
            ' Registers .ofx under HKEY_CLASSES_ROOT with the ProgID Ledger.ofx, whose open
            ' command runs /opt/ledger/ledger.bin; the form must then name that executable.
            Registry.ClassesRoot.CreateSubKey(".ofx").SetValue("", "Ledger.ofx")
            Registry.ClassesRoot.CreateSubKey("Ledger.ofx\shell\open\command").SetValue("", """/opt/ledger/ledger.bin"" ""%1""")
            Using p = New Program().Open()
                Assert.True(Ui.Run(Function() p.Form.OFXCheck.Enabled AndAlso p.Form.OFXCheck.Text.Contains("ledger.bin")))
                Ui.Run(Sub() p.Form.OFXCheck.Checked = True)
                ' Only the executable's file name is kept in AutoNotify.
                Assert.Equal("ledger.bin", Program.Settings.AutoNotify)
                Dim row = Ui.Run(Function() p.Form.DataGridView1.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells(1).Value = "one-account.sta").Index)
                Ui.CallPrivate(p.Form, "DataGridView1_CellDoubleClick", p.Form.DataGridView1, New DataGridViewCellEventArgs(1, row))
                ' Mono 6.8 hands no document to the desktop's opener, so the launch is seen failing.
                Assert.True(Ui.WaitFor(Function() p.Lines.Any(Function(l) l.StartsWith("Error launching file"))))
            End Using
        Finally
            ' Both keys are removed even when the test fails; False means a missing key raises no
            ' error.
            Registry.ClassesRoot.DeleteSubKeyTree(".ofx", False)
            Registry.ClassesRoot.DeleteSubKeyTree("Ledger.ofx", False)
        End Try
    End Sub

    <Fact>
    Public Sub Button2ChangesTheScanFolderAndRescans()
        Using p = New Program().Open()
            Dim other = Path.Combine(p.Root, "other")
            Directory.CreateDirectory(other)
            File.Copy(Path.Combine(Ui.Samples(), "two-accounts.mt940"), Path.Combine(other, "moved.mt940"))
            Ui.Folder = other
            Ui.Post(Sub() p.Form.Button2.PerformClick())
            ' After Button2 the list holds only moved.mt940 from the new folder, and nothing from
            ' the old one.
            Assert.True(Ui.WaitFor(Function() p.Rows().Count = 1 AndAlso p.Rows()(0).StartsWith("moved.mt940|")))
            ' Both the saved setting and the watcher must point to the new folder.
            Assert.Equal(other, Program.Settings.scanfolder)
            Assert.Equal(other, Ui.Run(Function() p.Form.FileSystemWatcher1.Path))
            p.Out(p.Ofx, "moved.ofx")
        End Using
    End Sub

    <Fact>
    Public Sub SaveFolderLinkWithNoFolderSetsTheDefaultThenOpensIt()
        Using p = New Program().Open()
            ' An empty QIFuserDir makes the link set the default folder before opening it.
            Program.Settings.QIFuserDir = String.Empty
            Ui.Run(Sub() p.Form.LinkLabel4.Links(0).Enabled = True)
            Ui.CallPrivate(p.Form, "SaveFolderLink_LinkClicked", p.Form.LinkLabel4, New LinkLabelLinkClickedEventArgs(Nothing))
            Dim qifDefault = Path.Combine(p.Root, "Documents", "QIF Files")
            Assert.True(Ui.WaitFor(Function() Directory.Exists(qifDefault)))
            Assert.Equal(qifDefault, Program.Settings.QIFuserDir)
            ' Mono 6.8 hands no folder to the desktop's file browser, so the opening is seen failing;
            ' what it was handed is the folder just set, not an empty name.
            Assert.True(Ui.WaitFor(Function() p.Lines.Any(Function(l) l.StartsWith("ERR: "))))
            ' No error about an unset file name may appear.
            Assert.DoesNotContain(p.Lines, Function(l) l.Contains("file name has not been"))
        End Using
    End Sub
End Class
