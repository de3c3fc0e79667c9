Imports System.IO

Public Class ConvertTests

    ''' <summary>
    ''' Turns a yymmdd date, as the statements write it, into this culture's short date, so the
    ''' expected row text follows whatever culture the tests run under; "090531" parses as 31 May
    ''' 2009 and prints as 5/31/2009 under en-US.
    ''' </summary>
    Private Shared Function D(yymmdd As String) As String
        Return Date.ParseExact(yymmdd, "yyMMdd", Nothing).ToString("d")
    End Function

    <Fact>
    Public Sub ScanListsStatementFilesAndWritesOfx202()
        Using p As New Program()
            ' A file whose name only begins with a statement's name is not its output.
            File.WriteAllText(Path.Combine(p.Ofx, "one-account-old.ofx"), "older")
            p.Open()
            Dim rows = p.Rows()
            ' Exactly two rows, one per statement file; the two-account file still gives a single
            ' row.
            Assert.Equal(2, rows.Count)
            ' The row text starts with the file name and "|", then "(1)" and the first and last
            ' dates of the one-account sample, 31 May and 3 June 2009.
            Assert.Contains(rows, Function(r) r.StartsWith($"one-account.sta|(1) {D("090531")} {D("090603")}|"))
            ' The two-account row is checked only for its "(2)" prefix and for holding both dates,
            ' 7 and 5 June 2009, wherever they fall.
            Assert.Contains(rows, Function(r) r.StartsWith("two-accounts.mt940|(2) ") AndAlso r.Contains(D("090607")) AndAlso r.Contains(D("090605")))
            Dim ofx = p.Out(p.Ofx, "one-account.ofx")
            Assert.StartsWith("<?xml version=""1.0"" encoding=""UTF-8""?>", ofx)
            Assert.Contains("VERSION=""202""", ofx)
            ' Parsing begins at "<OFX>", so the XML declaration and the OFX header instruction
            ' before the root element are skipped.
            Dim x = XElement.Parse(ofx.Substring(ofx.IndexOf("<OFX>")))
            Dim trns = x.Descendants("STMTTRN").ToList()
            ' Amounts keep their sign and exactly two decimals with a point, in the statement's
            ' order: a 25.50 debit, a 500.00 credit and a 75.00 check.
            Assert.Equal({"-25.50", "500.00", "-75.00"}, trns.Select(Function(t) t.Element("TRNAMT").Value))
            Assert.Equal({"DEBIT", "CREDIT", "CHECK"}, trns.Select(Function(t) t.Element("TRNTYPE").Value))
            ' The check's number keeps its leading zeros.
            Assert.Equal("000123", trns(2).Element("CHECKNUM").Value)
            Assert.Equal("INV-1001", trns(0).Element("REFNUM").Value)
            Assert.Equal("Acme Supplies", trns(0).Element("NAME").Value)
            Assert.Equal("Payment invoice 1001", trns(0).Element("MEMO").Value)
            ' Only the yyyyMMdd prefix of the OFX date is fixed; what follows it is not checked.
            Assert.StartsWith("20090601", trns(0).Element("DTPOSTED").Value)
            ' The Replace lets the ledger balance pass with either decimal mark, so 1399,50 and
            ' 1399.50 both match.
            Assert.Equal("1399.50", x.Descendants("LEDGERBAL").Elements("BALAMT").Single().Value.Replace(",", "."))
            Assert.StartsWith("20090531", x.Descendants("DTSTART").Single().Value)
            ' Splitting on "?>" and keeping the last piece drops every leading processing
            ' instruction; the two-account file must hold one STMTRS per account.
            Assert.Equal(2, XElement.Parse(p.Out(p.Ofx, "two-accounts.ofx").Split({"?>"}, StringSplitOptions.None).Last()).Descendants("STMTRS").Count)
            ' With the default settings only OFX is written, so the QIF folder stays empty.
            Assert.Empty(Directory.GetFiles(p.Qif))
            Assert.True(Ui.Run(Function() p.Form.DataGridView1.Rows(0).DefaultCellStyle.BackColor = Drawing.Color.LightGreen))
        End Using
    End Sub

    <Fact>
    Public Sub AccountInTwoCurrenciesWithoutRatesShowsTheErrorOnItsRow()
        Using p As New Program(False)
            ' Appends to the one-account sample a second block 4 for the same account 123456789 in
            ' USD: opening credit 100,00, one 5,00 debit and closing credit 95,00 (100 − 5 = 95),
            ' so that account now has statements in two currencies.
            File.WriteAllText(Path.Combine(p.Scan, "fx.sta"), File.ReadAllText(Path.Combine(Ui.Samples(), "one-account.sta")) &
                              $"{{4:{vbCrLf}:20:FX{vbCrLf}:25:123456789{vbCrLf}:28C:42/2{vbCrLf}:60F:C090531USD100,00{vbCrLf}:61:0906010601D5,00NTRFFX-1{vbCrLf}:62F:C090603USD95,00{vbCrLf}-}}")
            p.Open()
            ' The fx.sta row must come to show the OFX error; if it doesn't, the failure message
            ' lists every row.
            Assert.True(Ui.WaitFor(Function() p.Rows().Any(Function(r) r.StartsWith("fx.sta|") AndAlso r.Contains("|Error making OFX file"))), String.Join(" | ", p.Rows()))
        End Using
    End Sub

    <Theory>
    <InlineData("Checked")>
    <InlineData("")>
    Public Sub Ofx102HasTheSgmlHeaderAndStripsTagsWhenTicked(sgml As String)
        Using p As New Program()
            Program.Settings.OFXVersion = "102"
            Program.Settings.sgml = sgml
            p.Open()
            Dim ofx = p.Out(p.Ofx, "one-account.ofx")
            ' OFX 1.02 output begins with the plain-text SGML header, its lines joined by CRLF.
            Assert.StartsWith("OFXHEADER:100" & vbCrLf & "DATA:OFXSGML" & vbCrLf & "VERSION:102", ofx)
            ' With sgml "Checked", leaf elements such as TRNAMT lose their closing tags, and with
            ' "" they keep them; aggregates such as STMTTRN keep theirs either way.
            Assert.Equal(sgml = "", ofx.Contains("</TRNAMT>"))
            Assert.Contains("<TRNAMT>-25.50", ofx)
            Assert.Contains("</STMTTRN>", ofx)
        End Using
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub QifHasEveryTransactionAndOpeningBalanceWhenAsked(balances As Boolean)
        Using p As New Program()
            Program.Settings.SaveFileType = "QIF"
            Program.Settings.QIFBalances = balances
            p.Open()
            ' Splitting on CRLF or LF lets the checks hold with either line ending.
            Dim qif = p.Out(p.Qif, "one-account.qif").Split({vbCrLf, vbLf}, StringSplitOptions.None)
            ' The file opens with the account header, then N and the account number.
            Assert.Equal({"!Account", "N123456789"}, qif.Take(2))
            ' Balance lines come only when QIFBalances is set: "/" with the closing date 3 June
            ' 2009, and "$" with 1399.5 in CDbl's current-culture form, e.g. "$1399.5" under
            ' en-US.
            Assert.Equal(balances, qif.Contains("/" & D("090603")))
            Assert.Equal(balances, qif.Contains("$" & CDbl(1399.5)))
            ' Amount lines start with T; "TBank" also starts with T but is the account type line,
            ' so it is left out.
            Assert.Equal({"T-25.50", "T500.00", "T-75.00"}, qif.Where(Function(l) l.StartsWith("T") AndAlso l <> "TBank"))
            Assert.Contains("N000123", qif)
            Assert.Contains("PAcme Supplies", qif)
            ' Memo and reference share the M line, joined by a tab.
            Assert.Contains("MPayment invoice 1001" & vbTab & "INV-1001", qif)
            Assert.Contains("D" & D("090601"), qif)
            Assert.Equal(2, p.Out(p.Qif, "two-accounts.qif").Split({vbCrLf, vbLf}, StringSplitOptions.None).Count(Function(l) l = "!Account"))
            ' Only QIF is written here, so the OFX folder stays empty.
            Assert.Empty(Directory.GetFiles(p.Ofx))
        End Using
    End Sub

    <Fact>
    Public Sub SaveBothWritesOfxAndQif()
        Using p As New Program()
            Program.Settings.SaveBoth = True
            p.Open()
            p.Out(p.Ofx, "one-account.ofx")
            p.Out(p.Qif, "one-account.qif")
            Assert.True(Ui.Run(Function() p.Form.CheckBox1.Checked AndAlso Not p.Form.RadioButton1.Enabled))
        End Using
    End Sub

    <Fact>
    Public Sub DroppedStatementIsListedAndConvertedOthersAreCounted()
        Using p = New Program(False).Open()
            Dim statement = Path.Combine(p.Root, "dropped.sta"), other = Path.Combine(p.Root, "notes.txt")
            File.Copy(Path.Combine(Ui.Samples(), "one-account.sta"), statement)
            File.WriteAllText(other, "no statement here")
            ' A folder dropped first is counted as not added, and the files after it still go in.
            Ui.CallPrivate(p.Form, "Form1_DragDrop", p.Form, New DragEventArgs(New DataObject(DataFormats.FileDrop, {p.Ofx, statement, other}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
            ' One statement is added; the folder and notes.txt are the two not added.
            Assert.True(Ui.WaitFor(Function() p.Lines.Contains("1 file(s) added, 2 file(s) NOT added.")), String.Join(" | ", p.Lines))
            Assert.Single(p.Rows(), Function(r) r.StartsWith($"dropped.sta|{D("090531")} {D("090603")}|"))
            p.Out(p.Ofx, "dropped.ofx")
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClickRewritesTheOutputs()
        Using p = New Program().Open()
            Dim ofx = Path.Combine(p.Ofx, "one-account.ofx")
            p.Out(p.Ofx, "one-account.ofx")
            ' Overwriting the output means only a fresh conversion can pass the final check.
            File.WriteAllText(ofx, "stale")
            ' The row is found by its file-name cell rather than by assuming its position.
            Dim row = Ui.Run(Function() p.Form.DataGridView1.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells(1).Value = "one-account.sta").Index)
            Ui.CallPrivate(p.Form, "DataGridView1_CellDoubleClick", p.Form.DataGridView1, New DataGridViewCellEventArgs(1, row))
            Assert.True(Ui.WaitFor(Function() File.Exists(ofx) AndAlso File.ReadAllText(ofx).Contains("<OFX>")))
        End Using
    End Sub

    <Fact>
    Public Sub WatchedFolderAddsRenamesAndRemovesRows()
        Using p = New Program(False).Open()
            ' A file made while the scan worker is busy waits for it.
            Dim busy As New Threading.ManualResetEventSlim()
            ' This extra DoWork handler blocks until busy is set, so the worker stays busy while
            ' new.sta appears.
            AddHandler p.Form.BackgroundWorker1.DoWork, Sub(s, e) busy.Wait()
            Ui.Run(Sub() p.Form.BackgroundWorker1.RunWorkerAsync(New String() {}))
            File.Copy(Path.Combine(Ui.Samples(), "one-account.sta"), Path.Combine(p.Scan, "new.sta"))
            ' The 1.5 s wait lets the folder watcher see new.sta while the worker is still held.
            Threading.Thread.Sleep(1500)
            busy.Set()
            ' new.sta must still get its row once the worker is released.
            Assert.True(Ui.WaitFor(Function() p.Rows().Any(Function(r) r.StartsWith("new.sta|"))), String.Join(" | ", p.Lines))
            p.Out(p.Ofx, "new.ofx")
            ' A rename must rename the row, and the deletion must empty the list, since new.sta
            ' was the only statement listed.
            File.Move(Path.Combine(p.Scan, "new.sta"), Path.Combine(p.Scan, "renamed.sta"))
            Assert.True(Ui.WaitFor(Function() p.Rows().Any(Function(r) r.StartsWith("renamed.sta|"))))
            File.Delete(Path.Combine(p.Scan, "renamed.sta"))
            Assert.True(Ui.WaitFor(Function() p.Rows().Count = 0))
        End Using
    End Sub
End Class
