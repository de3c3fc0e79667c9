' Finds statement files, lists them in the grid, and converts them through FileParser.ProcessFile.
' Files reach it either from a folder scan in BackgroundWorker1 or from files dropped on the form
' or grid. The worker sends each matching file to ProgressChanged, which adds a grid row on the UI
' thread and stores the full path in the row Tag. When the scan ends, RunWorkerCompleted goes over
' all rows and converts those whose QIF or OFX output is missing. Dropped files are added and
' converted right away. Status text goes through MainLabel, and its LabelQueue event trims and
' colours Label1.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Callers pass the ToString of a parsed Date, so the IsDate path runs and the result is that
    ''' day in the current culture's short date form, with the time dropped. Text that is not a date
    ''' is read as an OLE Automation day number.
    ''' </summary>
    Private Function FormatDates(ByVal value As String) As String
        If Not IsDate(value) Then
            Return Date.FromOADate(value).ToString("d")
        End If
        Return CDate(value).ToString("d")
    End Function
    ''' <summary>
    ''' Removes the tags one after another, each from the result of the previous removal, so one
    ''' removal can produce a new match for a later tag. An empty list returns the input unchanged,
    ''' and an empty tag string makes String.Replace throw.
    ''' </summary>
    Public Shared Function SgmlOFX(ByVal OFXstr As String, ByVal tags As System.Collections.Generic.List(Of String)) As String
        Dim OFXout = OFXstr
        For Each tag As String In tags
            OFXout = OFXout.Replace(tag, String.Empty)
        Next
        Return OFXout
    End Function
    Private Sub BackgroundWorker1_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) _
 Handles BackgroundWorker1.DoWork
        ' Counts statement sections (block 4 entries that hold a :61: line), not files, so a file
        ' with three such sections adds three.
        Dim filecount As Integer = 0
        ' e.Argument must be a String array of file paths.
        For Each scanfile As String In DirectCast(e.Argument, String())
            Dim blockcontent = FileParser.GetBlock("4", File.ReadAllText(scanfile))
            Dim origbal As New List(Of String)
            Dim accntnum As New List(Of String)
            For Each bl4 In blockcontent
                Dim bl4tl = FileParser.Block4ToList(bl4)
                ' Only sections with at least one :61: line are counted. Sections without one add
                ' no account and no dates.
                If bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":61:")).ToList.Count > 0 Then
                    ' Takes one account per section from the text after the last colon of the
                    ' first :25: line, so ":25:12345678" gives "12345678". A section with no :25:
                    ' line gets "888888888".
                    accntnum.Add(bl4tl.Where(Function(x) x.StartsWith(":25:")).Select(Function(x) x.Substring(x.LastIndexOf(":") + 1).Trim).DefaultIfEmpty("888888888").FirstOrDefault)
                    ' IndexOf(":"c, 1) finds the colon that closes the tag. Plus 2 skips that
                    ' colon and the one-letter mark after it, leaving six yyMMdd digits. For
                    ' ":60F:C" followed by six digits, the closing colon is at index 4, so the
                    ' digits start at index 6. ":60" also matches ":60F" and ":60M", and text that
                    ' does not parse throws, which ends the worker with e.Error set.
                    origbal.AddRange(bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":60")).Select(Function(x) FormatDates(Date.ParseExact(x.Substring(x.IndexOf(":"c, 1) + 2, 6), "yyMMdd", Nothing).ToString)).ToArray)
                    origbal.AddRange(bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":62")).Select(Function(x) FormatDates(Date.ParseExact(x.Substring(x.IndexOf(":"c, 1) + 2, 6), "yyMMdd", Nothing).ToString)).ToArray)
                    origbal.AddRange(bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":64:")).Select(Function(x) FormatDates(Date.ParseExact(x.Substring(x.IndexOf(":"c, 1) + 2, 6), "yyMMdd", Nothing).ToString)).ToArray)
                    filecount += 1
                End If
            Next
            ' A file with no counted section reports nothing and gets no row.
            If accntnum.Count > 0 Then
                ' UserState is {full path, "(distinct account count) distinct dates"}. Two
                ' sections with the same account give "(1) …".
                CType(sender, System.ComponentModel.BackgroundWorker).ReportProgress(0, New String() {scanfile, $"({accntnum.Distinct.Count}) {String.Join(" ", origbal.Distinct.ToArray).Trim}"})
            End If
        Next
        ' RunWorkerCompleted shows this text when no error occurred.
        e.Result = $"Found {filecount} MT940 files in folder."
    End Sub
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        DataGridView1.Rows.Add(fLogo, Path.GetFileName(DirectCast(e.UserState, String())(0)), DirectCast(e.UserState, String())(1))
        ' The trimmed full path in Tag is used to skip duplicate drops and as the conversion
        ' source after the scan.
        DataGridView1.Rows(DataGridView1.Rows.Count - 1).Tag = DirectCast(e.UserState, String())(0).Trim
    End Sub
    Private Sub DataGridView1_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles DataGridView1.DragDrop
        DragDropCombo(e)
    End Sub
    Private Sub Form1_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragEnter, DataGridView1.DragEnter
        ' Only file drops get the Copy effect. Other data leaves the effect at None, so no drop
        ' follows.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub
    Private Sub Form1_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles Me.DragDrop
        DragDropCombo(e)
    End Sub
    ''' <summary>
    ''' Both drop handlers use this. Each file is handled in its own Try, so one bad file does not
    ''' stop the rest.
    ''' </summary>
    Private Sub DragDropCombo(ByVal e As DragEventArgs)
        Try
            Dim filesdropped As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            Dim goodfiles As New List(Of String)
            Dim badfiles As New List(Of String)
            ' Full paths of the rows already listed, used to reject dropped files that are already
            ' in the grid.
            Dim rowfiles = DataGridView1.Rows.Cast(Of DataGridViewRow).Where(Function(z) Not String.IsNullOrEmpty(z.Tag.ToString)).Select(Function(z) CStr(z.Tag)).ToArray
            For Each scanfile As String In filesdropped
                Try
                    ' Path.GetExtension includes the dot (".txt"), so the match depends on how
                    ' FileExtensions stores its entries.
                    If Not rowfiles.Contains(scanfile) AndAlso Me.FileExtensions.Contains(Path.GetExtension(scanfile)) Then
                        Dim blockcontent = FileParser.GetBlock("4", File.ReadAllText(scanfile))

                        Dim origbal As New List(Of String)
                        Dim accntnum As New List(Of String)

                        For Each bl4 In blockcontent
                            Dim bl4tl = FileParser.Block4ToList(bl4)
                            If bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":61:")).ToList.Count > 0 Then
                                accntnum.Add(bl4tl.Where(Function(x) x.StartsWith(":25:")).Select(Function(x) x.Substring(x.LastIndexOf(":") + 1).Trim).DefaultIfEmpty("888888888").FirstOrDefault)
                                origbal.AddRange(bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":60")).Select(Function(x) FormatDates(Date.ParseExact(x.Substring(x.IndexOf(":"c, 1) + 2, 6), "yyMMdd", Nothing).ToString)).ToArray)
                                origbal.AddRange(bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":62")).Select(Function(x) FormatDates(Date.ParseExact(x.Substring(x.IndexOf(":"c, 1) + 2, 6), "yyMMdd", Nothing).ToString)).ToArray)
                                origbal.AddRange(bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":64:")).Select(Function(x) FormatDates(Date.ParseExact(x.Substring(x.IndexOf(":"c, 1) + 2, 6), "yyMMdd", Nothing).ToString)).ToArray)
                            End If
                        Next
                        If accntnum.Count > 0 Then
                            ' Unlike rows from the scan, this summary has no "(account count)"
                            ' prefix.
                            DataGridView1.Rows.Add(fLogo, Path.GetFileName(scanfile), String.Join(" ", origbal.Distinct.ToArray))
                            DataGridView1.Rows(DataGridView1.Rows.Count - 1).Tag = scanfile.Trim
                            ' The file is converted at once instead of waiting for
                            ' RunWorkerCompleted.
                            FileParser.ProcessFile(New Dictionary(Of String, Object) From {{"fpath", scanfile}}, FXTable.Clone, ProgressFlag)
                            If Not goodfiles.Contains(scanfile) Then
                                goodfiles.Add(scanfile)
                            End If
                        Else
                            If Not badfiles.Contains(scanfile) Then
                                badfiles.Add(scanfile)
                            End If
                        End If
                    Else
                        Dim blockcontent = FileParser.GetBlock("4", File.ReadAllText(scanfile))
                        Dim origbal As New List(Of String)
                        Dim accntnum As New List(Of String)
                        For Each bl4 In blockcontent
                            Dim bl4tl = FileParser.Block4ToList(bl4)
                            If bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":61:")).ToList.Count > 0 Then
                                accntnum.Add(bl4tl.Where(Function(x) x.StartsWith(":25:")).Select(Function(x) x.Substring(x.LastIndexOf(":") + 1).Trim).DefaultIfEmpty("888888888").FirstOrDefault)
                                origbal.AddRange(bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":60")).Select(Function(x) FormatDates(Date.ParseExact(x.Substring(x.IndexOf(":"c, 1) + 2, 6), "yyMMdd", Nothing).ToString)).ToArray)
                                origbal.AddRange(bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":62")).Select(Function(x) FormatDates(Date.ParseExact(x.Substring(x.IndexOf(":"c, 1) + 2, 6), "yyMMdd", Nothing).ToString)).ToArray)
                                origbal.AddRange(bl4tl.Where(Function(x) x.ToString.Trim.StartsWith(":64:")).Select(Function(x) FormatDates(Date.ParseExact(x.Substring(x.IndexOf(":"c, 1) + 2, 6), "yyMMdd", Nothing).ToString)).ToArray)
                            End If
                        Next
                        ' Duplicates and files with the wrong extension end up counted as not
                        ' added.
                        If Not badfiles.Contains(scanfile) Then
                            badfiles.Add(scanfile)
                        End If
                    End If
                Catch ex As Exception
                    ' A file that cannot be read, or a folder, is reported and counted as not
                    ' added, and the other files still go on.
                    MainLabel.AddItem($"Er5: {Path.GetFileName(scanfile)}: {ex.Message}")
                    If Not badfiles.Contains(scanfile) Then
                        badfiles.Add(scanfile)
                    End If
                End Try
            Next
            ' Errors outside the per-file Try, such as a drop without file data, are caught below
            ' and show no message.
            MainLabel.AddItem($"{goodfiles.Count} file(s) added, {badfiles.Count} file(s) NOT added.")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MainLabel_Handler(ByVal sender As Object, ByVal e As String) Handles MainLabel.LabelQueue
        ' Limits the text to about 563 pixels in Label1's font.
        Label1.Text = LabelTrim(e, Label1.Font, 563)
        ' StartsWith here is case-sensitive, so "Er5: …" turns red but "ERR: …" from PushLast
        ' stays black.
        Label1.ForeColor = If(Label1.Text.StartsWith("Er"), Color.Red, If(Label1.Text.StartsWith("Inf"), Color.Blue, Color.Black))
        If {"Store Licensing inactive.", "Licensing not activated."}.Contains(Label1.Text) Then
            ' boxbool makes the licence box appear only once while it stays True.
            If Not boxbool Then
                boxbool = True
                MessageBox.Show("Unable to verify license. Please log into the Microsoft Store using your licensed credentials to use the application.", Label1.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Measures with a throwaway Label's Graphics and cuts the text in proportion until it fits.
    ''' With a width of 1126 and a maximum of 563, k is 0.5, and 100 characters become 47 plus
    ''' "...", which is then measured again. Empty text measures 0, so k is Infinity and the loop is
    ''' skipped. The cut length must stay at least 3 for Substring.
    ''' </summary>
    Public Shared Function LabelTrim(text As String, font As Font, maxSizeInPixels As Integer) As String
        Dim label As New Label
        Dim graphics As Graphics = label.CreateGraphics
        Dim sizeInPixels As Integer = Convert.ToInt32(graphics.MeasureString(text, font).Width) ' not precise
        Dim k As Double = Convert.ToDouble(maxSizeInPixels) / sizeInPixels
        While (k < 1)
            text = text.Substring(0, Convert.ToInt32(text.Length * k) - 3) & "..."
            sizeInPixels = Convert.ToInt32(graphics.MeasureString(text, font).Width) ' probably not precise
            k = Convert.ToDouble(maxSizeInPixels) / sizeInPixels
        End While
        graphics.Dispose()
        label.Dispose()
        Return text
    End Function
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            MainLabel.AddItem(e.Error.Message)
        Else
            MainLabel.AddItem(e.Result.ToString)
        End If
        For Each row As DataGridViewRow In DataGridView1.Rows
            ' Each row gets its own cloned table, so one conversion does not share it with the
            ' next.
            Dim TempTable = FXTable.Clone
            ' GetFileName discards the scanfolder part, so "a.sta" in the row becomes "a.qif" in
            ' QIFuserDir and "a.ofx" in OFXuserDir.
            Dim qifFile As String = Path.Combine(My.Settings.QIFuserDir, Path.GetFileName(Path.ChangeExtension(Path.Combine(My.Settings.scanfolder, row.Cells(1).Value), "qif")))
            Dim ofxFile As String = Path.Combine(My.Settings.OFXuserDir, Path.GetFileName(Path.ChangeExtension(Path.Combine(My.Settings.scanfolder, row.Cells(1).Value), "ofx")))
            If My.Settings.SaveBoth Then
                ' With SaveBoth on, the file is converted when either output is missing, and
                ' Continue For skips the single-type checks below.
                If Not File.Exists(qifFile) OrElse Not File.Exists(ofxFile) Then
                    ' The source path is the row Tag, so a dropped file from another folder is
                    ' read where it lies.
                    FileParser.ProcessFile(New Dictionary(Of String, Object) From {{"fpath", row.Tag}}, TempTable, ProgressFlag)
                    Continue For
                End If
            End If
            'SaveFileType
            If My.Settings.SaveFileType.Equals("QIF") AndAlso Not File.Exists(qifFile) Then
                FileParser.ProcessFile(New Dictionary(Of String, Object) From {{"fpath", row.Tag}}, TempTable, ProgressFlag)
            ElseIf My.Settings.SaveFileType.Equals("OFX") AndAlso Not File.Exists(ofxFile) Then
                FileParser.ProcessFile(New Dictionary(Of String, Object) From {{"fpath", row.Tag}}, TempTable, ProgressFlag)
            Else
                ' Reached when the chosen output already exists, or with SaveBoth when both exist.
                ' The row shows why it was skipped.
                row.Cells("Status").Value = $"{If(My.Settings.SaveBoth, "OFX and QIF files exist.", If(My.Settings.SaveFileType.Equals("QIF"), "QIF", "OFX") & " file exists @ " & File.GetLastWriteTime(If(My.Settings.SaveFileType.Equals("QIF"), qifFile, ofxFile)))}"
            End If
        Next
    End Sub
    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            ' Opens the scan folder through the shell. A failure is reported with an "ERR:"
            ' message.
            Process.Start(My.Settings.scanfolder)
        Catch ex As Exception
            MainLabel.PushLast($"ERR: {ex.Message}")
        End Try
    End Sub
End Class
