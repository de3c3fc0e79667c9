' Converts a parsed statement into QIF text and saves it. The statement arrives as a dictionary
' holding the source "path", a per-account "balances" map and a "table" of transaction rows. Text
' is built account by account in one StringBuilder: an account header, optionally its opening
' balance, then each bank transaction followed by its split lines. The file goes to the Downloads
' folder when running as a UWP app, otherwise to the configured QIF directory. Progress and
' outcome go out through ProgressFlag as dictionaries with "Status" and "done" keys, after which
' the saved file may be opened.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Windows.Storage

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Being an Async Sub, this cannot be awaited by callers; success or failure is visible only
    ''' through the progress reports it sends.
    ''' </summary>
    Private Async Sub WriteQIF(e As Dictionary(Of String, Object))
        ' Keeps the source file name but swaps its extension, e.g. a source "stmt.ofx" becomes
        ' "stmt.qif" inside QIFuserDir.
        Dim qifPath = Path.Combine(My.Settings.QIFuserDir, Path.GetFileName(Path.ChangeExtension(e.Item("path"), "qif")))
        CType(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", e.Item("path")}, {"Status", String.Format("Writing QIF file {0} ...", Path.GetFileName(qifPath))}})
        Dim balances As Dictionary(Of String, Dictionary(Of String, List(Of Object)))
        balances = e.Item("balances")
        Dim QIFtext As New StringBuilder
        ' Shared across every account in the loop below, so a FITID marked here suppresses that
        ' row wherever it turns up later.
        Dim writtenIds As New List(Of String)
        Dim SplitRows As List(Of DataRow) = Nothing

        For Each account As String In balances.Keys.ToArray
            QIFtext.Append("!Account" & Environment.NewLine)
            QIFtext.Append("N" & account & Environment.NewLine)
            If My.Settings.QIFBalances Then
                ' The entry under the first key of the account's balances holds the date at index
                ' 0 and the balance amount at index 1.
                QIFtext.Append("/" & FormatDates(balances(account)(balances(account).Keys.First).Item(0)) & Environment.NewLine)
                QIFtext.Append("$" & CDbl(balances(account)(balances(account).Keys.First).Item(1)) & Environment.NewLine)
            End If
            QIFtext.Append("TBank" & Environment.NewLine)
            QIFtext.Append("^" & Environment.NewLine)
            QIFtext.Append("!Type:Bank" & Environment.NewLine)
            ' Rows are matched with Equals, so the Account value must be the same string as the
            ' balances key to be included.
            Dim Rows As DataRow() = CType(e.Item("table"), DataTable).Rows.Cast(Of DataRow)().Where(Function(R) R.Item("Account").Equals(account)).ToArray()
            For Each Transaction As DataRow In Rows
                ' writtenIds holds the FITIDs already written as split lines, so any row sharing a
                ' Reference with an earlier transaction is skipped rather than written twice.
                If Not writtenIds.Contains(Transaction.Item("FITID")) Then
                    ' The short date pattern of the current UI culture is used, so the written
                    ' date layout depends on the machine's locale.
                    QIFtext.Append("D" & CDate(Transaction.Item("Date")).ToString("d", CultureInfo.CurrentUICulture) & Environment.NewLine)
                    If CStr(Transaction.Item("TRNTYPE")) = "CHECK" Then
                        If Not IsDBNull(Transaction.Item("Reference")) Then
                            QIFtext.Append("N" & Transaction.Item("Reference") & Environment.NewLine)
                        End If
                    End If
                    ' Memo and Reference are joined with a tab and trimmed, so a row with no memo
                    ' and Reference "123" gives "M123" with no leading tab.
                    If (Not IsDBNull(Transaction.Item("Memo"))) OrElse (Not IsDBNull(Transaction.Item("Reference"))) Then _
                        QIFtext.Append("M" & String.Join(vbTab, New String() {If(IsDBNull(Transaction.Item("Memo")), String.Empty, Transaction.Item("Memo")), If(IsDBNull(Transaction.Item("Reference")), String.Empty, Transaction.Item("Reference"))}).Trim & Environment.NewLine)
                    If (Not IsDBNull(Transaction.Item("Payee"))) AndAlso (Not String.IsNullOrEmpty(CStr(Transaction.Item("Payee")).Trim)) Then
                        QIFtext.Append(String.Format("P{0}{1}", CStr(Transaction.Item("Payee")), vbNewLine))
                    End If
                    Dim amt As String
                    ' Formatting to "n2" and parsing back rounds to two decimals, e.g. 1234.567
                    ' becomes 1,234.57 under a culture using comma grouping.
                    amt = CDbl(Transaction.Item("Amount")).ToString("n2")
                    QIFtext.Append("T" & CDbl(amt).ToString("n2") & Environment.NewLine)
                    ' The current transaction matches its own Reference, so every written
                    ' transaction gets at least one S/$ pair. Rows whose Reference is DBNull also
                    ' match one another, because DBNull.Value is a single shared instance.
                    SplitRows = Rows.Where(Function(x) x.Item("Reference").Equals(Transaction.Item("Reference"))).ToList()
                    If Not IsNothing(SplitRows) Then
                        For Each splitRow As DataRow In SplitRows
                            If IsDBNull(splitRow.Item("Payee")) Then
                                ' The fallback label uses the row's position within the group, so
                                ' a memo-less, payee-less third row is written as "Split 2".
                                QIFtext.Append("S" & If(IsDBNull(splitRow.Item("Memo")), "Split " & Array.IndexOf(SplitRows.ToArray, splitRow), splitRow.Item("Memo")) & Environment.NewLine)
                            Else
                                QIFtext.Append("S" & splitRow.Item("Payee") & Environment.NewLine)
                            End If
                            amt = CDbl(splitRow.Item("Amount")).ToString()
                            QIFtext.Append("$" & CDbl(amt).ToString("n2") & Environment.NewLine)
                            ' Recording each split's FITID stops those rows from being written
                            ' again as transactions of their own.
                            writtenIds.Add(splitRow.Item("FITID"))
                        Next
                    End If
                    SplitRows = Nothing
                    QIFtext.Append("^" & Environment.NewLine)
                End If
            Next
            ' Separates accounts with a blank line except after the last one; with three accounts,
            ' only the first two are followed by one.
            If balances.Keys.Count > 1 AndAlso
            Not Array.IndexOf(balances.Keys.ToArray, account) = (balances.Keys.Count - 1) Then

                QIFtext.Append(vbNewLine)
            End If
        Next
        If IsRunningAsUwp() Then
            Try
                ' GenerateUniqueName avoids overwriting an existing file, so the saved name can
                ' gain a suffix.
                Dim file As StorageFile = Await Windows.Storage.DownloadsFolder.CreateFileAsync(Path.GetFileName(Path.ChangeExtension(e.Item("path"), "qif")), CreationCollisionOption.GenerateUniqueName)
                Await FileIO.WriteTextAsync(file, QIFtext.ToString().Trim)
                CType(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", file.Path}, {"orig", Path.GetFileName(e.Item("path"))}, {"done", "OK"}, {"Status", String.Format("OK. QIF file {0} saved.", file.Name)}})
                ' The saved name may differ from the source name, so the open-file step below
                ' launches this path.
                qifPath = file.Path
            Catch ex As Exception
                CType(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", e.Item("path")}, {"done", "ER"}, {"Status", String.Format("Error saving QIF file: {0}", ex.Message)}})
                ' Leaving here skips the launch step, since no file was saved.
                Exit Sub
            End Try
        Else
            Try
                ' The text is trimmed first, so the trailing newline after the final "^" is
                ' dropped.
                File.WriteAllText(qifPath, QIFtext.ToString.Trim, Encoding.UTF8)
                CType(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", e.Item("path")}, {"done", "OK"}, {"Status", String.Format("OK. QIF file {0} saved.", Path.GetFileName(qifPath))}})
            Catch ex As Exception
                CType(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {{"path", e.Item("path")}, {"done", "ER"}, {"Status", String.Format("Error saving QIF file: {0}", ex.Message)}})
                Exit Sub
            End Try
        End If
        Try
            ' Opening the file happens only when the checkbox is both enabled and checked. Launch
            ' errors go to the label rather than the progress reporter, because the save itself
            ' already succeeded.
            If OFXCheck.Enabled AndAlso OFXCheck.Checked Then
                If IsRunningAsUwp() Then
                    Dim outf As StorageFile = Await StorageFile.GetFileFromPathAsync(qifPath)
                    Await Windows.System.Launcher.LaunchFileAsync(outf)
                Else
                    Diagnostics.Process.Start(qifPath)
                End If
            End If
        Catch ex As Exception
            MainLabel.PushLast(String.Format("Error launching file: {0}", ex.Message))
        End Try
    End Sub


End Class
