' Connects the window's controls to the conversion work. A created file with a listed extension is
' sent to BackgroundWorker1. A double-clicked row is reprocessed through FileParser.ProcessFile.
' Both paths report back through ClassProgressHandler, which updates the grid row and writes OFX
' and/or QIF output unless a same-named target already exists. Grid rows are matched everywhere by
' the file name in column 1. Checkbox and radio handlers keep My.Settings and the enabled state of
' related controls in step. The drag handlers share MoveForm and MoveForm_MousePosition.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Filesystemwatch Subs"
    ''' <summary>
    ''' Lowercasing the extension and comparing with case-sensitive String.Equals means
    ''' FileExtensions entries must be lowercase and include the dot. For example, "a.STA" yields
    ''' ".sta".
    ''' </summary>
    Private Sub OnChanged(source As Object, e As FileSystemEventArgs) Handles FileSystemWatcher1.Created, FileSystemWatcher1.Deleted
        Try
            Dim ext As String = If(Path.GetExtension(e.FullPath).ToLower, String.Empty)

            If Me.FileExtensions.Any(Function(p) String.Equals(p, ext)) _
                AndAlso {WatcherChangeTypes.Created, WatcherChangeTypes.Deleted}.Contains(e.ChangeType) Then
                If e.ChangeType = WatcherChangeTypes.Created Then

                    ' This sleep runs on the UI thread, so the window stops responding for 200 ms
                    ' before the path is handed on.
                    Thread.Sleep(200)
                    ' RunWorkerAsync throws InvalidOperationException while the worker is busy, so a
                    ' file created during a run waits, with the window's messages still handled,
                    ' until that run has ended.
                    Do While Me.BackgroundWorker1.IsBusy
                        Application.DoEvents()
                        Thread.Sleep(100)
                    Loop
                    ' The worker receives a one-element array holding the full path of the new
                    ' file.
                    Me.BackgroundWorker1.RunWorkerAsync(New String() {e.FullPath})
                Else

                    ' Rows are matched by file name only, so a same-named file from another folder
                    ' removes the same row. Only the first match is removed.
                    Dim rr As DataGridViewRow = DataGridView1.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(row) row.Cells(1).Value.Equals(Path.GetFileName(e.FullPath)))

                    If Not IsNothing(rr) Then Me.DataGridView1.Rows.Remove(rr)
                End If
            End If
        Catch ex As ArgumentNullException
        Catch ex1 As ArgumentOutOfRangeException
        Catch ex3 As InvalidOperationException
        Catch ex4 As Exception
            ' Only exceptions outside the three types above reach this log. The message says
            ' "create" or "delete" according to the event that failed.
            Me.MainLabel.AddItem($"Er3: File {If(e.ChangeType.Equals(WatcherChangeTypes.Created), "create", "delete")}: {ex4.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' On a rename, only the displayed name in column 1 changes. This happens only when the new
    ''' name has a listed extension and the old name is already in the grid. The row's Tag is left
    ''' as it was.
    ''' </summary>
    Private Sub OnRenamed(source As Object, e As RenamedEventArgs) Handles FileSystemWatcher1.Renamed
        Try
            Dim ext As String = If(Path.GetExtension(e.FullPath), String.Empty).ToLower

            Dim rr As DataGridViewRow = DataGridView1.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(row) row.Cells(1).Value.Equals(Path.GetFileName(e.OldFullPath)))

            If Me.FileExtensions.Any(Function(p) String.Equals(p, ext)) AndAlso Not IsNothing(rr) Then rr.Cells(1).Value = Path.GetFileName(e.FullPath)
        Catch ex2 As ArgumentOutOfRangeException
        Catch ex3 As ArgumentNullException
        Catch ex5 As ArgumentException
        Catch ex6 As InvalidOperationException
            ' Only InvalidOperationException is logged here; the argument exceptions are dropped
            ' without a message.
            Me.MainLabel.AddItem($"Er4: File rename: {ex6.Message}")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Setting Lbl.Text below raises TextChanged again. The shortened text is then measured once
    ''' more and may be shortened a second time by the fallback branch. Assigning an identical text
    ''' raises no further event.
    ''' </summary>
    Private Sub LinkLabel1_TextChanged(sender As Object, e As EventArgs) Handles LinkLabel1.TextChanged
        Try
            Dim Lbl As LinkLabel = TryCast(sender, LinkLabel)
            Dim sz As Single
            Using g As Graphics = Lbl.CreateGraphics()
                sz = g.MeasureString(Lbl.Text.Trim, Lbl.Font).Width
            End Using

            ' The 475-pixel limit is measured on the trimmed text in the label's own font.
            If sz > 475 Then

                Dim prx = Lbl.Text.Split(Path.DirectorySeparatorChar)
                ' The fallback keeps prx(0), prx(1) and the last segment, so paths with fewer than
                ' three segments are left unchanged.
                If prx.Count < 3 Then Exit Sub

                ' This picks the first non-blank segment longer than 7 characters that starts with
                ' "Win" and whose first 7 characters equal its last 7, ignoring case. For example,
                ' "WinAppsWinApps" qualifies.
                Dim v = prx.Where(Function(y) y.Trim.Length > 0).ToArray _
                        .Where(Function(y) y.Length > 7 AndAlso
                         String.Equals(Strings.Left(y, 3), "Win", StringComparison.InvariantCultureIgnoreCase) AndAlso
                         String.Equals(Strings.Left(y, 7), Mid(y, y.Length - 6, 7), StringComparison.InvariantCultureIgnoreCase)) _
                        .FirstOrDefault

                ' Without such a segment, the middle is dropped: "C:\Data\Bank\Reports\a.ofx"
                ' becomes "C:\Data\ ... \a.ofx". With one, every occurrence of it is replaced by "
                ' ... ".
                Lbl.Text = If(IsNothing(v), $"{prx(0)}{Path.DirectorySeparatorChar}{prx(1)}{Path.DirectorySeparatorChar} ... {Path.DirectorySeparatorChar}{prx(prx.Count - 1)}", Lbl.Text.Replace(v, " ... "))
            End If
        Catch ex1 As ArgumentNullException
            Me.MainLabel.AddItem($"Err4a: {ex1.Message}")
        Catch ex2 As ArgumentException
            Me.MainLabel.AddItem($"Err4a: {ex2.Message}")
        Catch ex3 As OverflowException
            Me.MainLabel.AddItem($"Err4a: {ex3.Message}")
        End Try
    End Sub

#Region "Checkboxes/radiobuttons"
    ''' <summary>
    ''' Checking "save both" disables the format radios, because both formats are written, and
    ''' enables the QIF balances box. The choice is saved at once.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        Try
            If DirectCast(sender, CheckBox).CheckState.Equals(CheckState.Checked) Then
                My.Settings.SaveBoth = True
                RadioButton1.Enabled = False
                RadioButton2.Enabled = False
                CheckBox2.Enabled = True
            Else
                My.Settings.SaveBoth = False
                RadioButton1.Enabled = True
                RadioButton2.Enabled = True
                ' CheckBox2 is set to follow RadioButton2. That change raises
                ' CheckBox2_CheckedChanged, which updates QIFBalances.
                CheckBox2.Checked = RadioButton2.Checked
            End If
            My.Settings.Save()
        Catch ex1 As InvalidEnumArgumentException
            Me.MainLabel.AddItem($"ER: Save both -> {ex1.Message}")
        End Try
    End Sub

    Private Sub CheckBox2_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox2.CheckedChanged
        Try
            With TryCast(sender, CheckBox)
                ' QIFBalances is not saved here. It is persisted by the next My.Settings.Save call
                ' made in another handler.
                My.Settings.QIFBalances = .CheckState.Equals(CheckState.Checked)
            End With
        Catch ex As InvalidEnumArgumentException
            Me.MainLabel.AddItem($"ER: Save QIF -> {ex.Message}")
        End Try
    End Sub

    Private Sub OFXCheck_CheckedChanged(sender As Object, e As EventArgs) Handles OFXCheck.CheckedChanged

        Try
            With TryCast(sender, CheckBox)
                ' When the box is unchecked or no save type is set, AutoNotify is cleared.
                ' Otherwise it stores the program name found for the type; "QIF" is looked up as
                ' ".qif".
                My.Settings.AutoNotify = If(.CheckState.Equals(CheckState.Checked) AndAlso Not String.IsNullOrEmpty(My.Settings.SaveFileType), GetAssociatedProgram(My.Settings.SaveFileType.ToLower()), String.Empty)
            End With
        Catch ex As InvalidEnumArgumentException
            Me.MainLabel.AddItem($"ER: Notify Associated -> {ex.Message}")
        End Try
    End Sub

    Private Sub CheckBox3_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox3.CheckedChanged
        Try
            With TryCast(sender, CheckBox)
                ' The flag is stored as the text "Checked" or an empty string, not as a Boolean.
                My.Settings.sgml = If(.CheckState = CheckState.Checked, "Checked", String.Empty)
            End With
        Catch ex As InvalidEnumArgumentException
            Me.MainLabel.AddItem($"ER: SGML Flag -> {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' A single handler serves four radio buttons. The unchecking button and disabled buttons do
    ''' nothing, so only the newly checked one acts. Buttons captioned "OFX" or "QIF" choose the
    ''' output format. Any other button is a version button whose Tag becomes OFXVersion; CheckBox3
    ''' is enabled only for Tag "102".
    ''' </summary>
    Private Sub RadioButton_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton4.CheckedChanged, RadioButton3.CheckedChanged, RadioButton2.CheckedChanged, RadioButton1.CheckedChanged
        With TryCast(sender, RadioButton)
            If .Enabled AndAlso .Checked Then
                Select Case .Text
                    Case "OFX", "QIF"
                        My.Settings.SaveFileType = .Text
                        CheckBox2.Enabled = .Text.Equals("QIF")
                        ' Switching to OFX clears QIF balances, since that option only applies to
                        ' QIF.
                        If .Text.Equals("OFX") AndAlso CheckBox2.Checked Then _
                            CheckBox2.Checked = False
                    Case Else
                        My.Settings.OFXVersion = CStr(.Tag).Trim
                        CheckBox3.Enabled = .Tag.Equals("102")
                End Select
                .Refresh()
                My.Settings.Save()
            End If
        End With
    End Sub

#End Region

    ''' <summary>
    ''' The extension key's default value gives a class name. That class's shell\open\command
    ''' default value is then split on double quotes. For "\"C:\Prog\QW.EXE\" \"%1\"", sa(0) is
    ''' empty and sa(1) gives "QW.EXE", which maps to "Quicken". For an unquoted command, sa(0)
    ''' holds the path. Dictionary keys match case-sensitively, and names not found are returned as
    ''' they are.
    ''' </summary>
    Public Function GetAssociatedProgram(FileExtension As String) As String

        Try
            Dim d As New Dictionary(Of String, String) From {
                {"QW.EXE", "Quicken"},
                {"AceMoneyImporter.exe", "Ace Money"},
                {"QBW32PremierProfessional.exe", "Quickbooks"},
                {"mnyimprt.exe", "MS Money"},
                {"SBA.exe", "Office Accounting"}
                }

            Dim st As String = Nothing

            Dim fileExtensionKey As RegistryKey
            Dim exeKey As RegistryKey

            fileExtensionKey = Registry.ClassesRoot
            exeKey = Registry.ClassesRoot

            ' An empty extension makes Substring throw. The catch below then logs it as not
            ' associated.
            If FileExtension.Substring(0, 1) <> "." Then FileExtension = "." & FileExtension
            fileExtensionKey = fileExtensionKey.OpenSubKey(FileExtension.Trim)
            ' A missing extension or command key returns an empty string without logging.
            If IsNothing(fileExtensionKey) Then Return String.Empty

            Dim o As String = fileExtensionKey.GetValue("")
            fileExtensionKey.Close()

            exeKey = exeKey.OpenSubKey($"{o}\shell\open\command")
            If IsNothing(exeKey) Then Return String.Empty

            Dim sa As String() = Split(exeKey.GetValue(Nothing), Chr(34))
            exeKey.Close()

            If sa(0).Trim.Length > 0 Then
                st = Path.GetFileName(sa(0).Replace("%1", ""))

                Return If(d.Keys.Contains(st), d(st), st)
            Else

                st = Path.GetFileName(sa(1).Replace("%1", ""))
                Return If(d.Keys.Contains(st), d(st), st)
            End If
        Catch
            ' Any failure here, including a missing sa(1), is reported as an unassociated
            ' extension and returns an empty string.
            Me.MainLabel.AddItem($"Inf1: {FileExtension} not associated.")
            Return String.Empty
        End Try
    End Function

    Private Sub Panel1_Paint(sender As Object, e As PaintEventArgs) Handles Panel1.Paint
        Dim r As New Rectangle(Point.Empty, DirectCast(sender, Panel).Size)

        ' The Khaki and SaddleBrown endpoints are replaced by InterpolationColors below. The
        ' result is dark for the top 5%, lightest at the middle and dark again at the bottom.
        Dim lgb As New Drawing2D.LinearGradientBrush(r, Color.Khaki, Color.SaddleBrown, Drawing2D.LinearGradientMode.Vertical)

        With lgb
            .InterpolationColors = New Drawing2D.ColorBlend With {
                .Positions = New Single() {0.0F, 0.05F, 0.5F, 1.0F},
                .Colors = New Color() {Color.SaddleBrown, Color.SaddleBrown, Color.SandyBrown, Color.SaddleBrown}
                }
            .GammaCorrection = True
        End With

        e.Graphics.FillRectangle(lgb, r)
        lgb.Dispose()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

#Region "Form moving"

    Public Sub MoveForm_Hover(sender As Object, e As EventArgs) Handles Me.MouseHover
        Cursor = Cursors.Hand
    End Sub

    Public Sub MoveForm_Leave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        Cursor = Cursors.Default
    End Sub

    Public Sub MoveForm_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If e.Button = MouseButtons.Left Then
            MoveForm = True
            Cursor = Cursors.NoMove2D

            ' The press point is kept in client coordinates so later moves can be measured against
            ' it.
            MoveForm_MousePosition = e.Location
        End If
    End Sub

    Public Sub MoveForm_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If MoveForm Then
            ' The form moves with the pointer, so the pointer's client position returns to the
            ' stored point and each move adds only the new offset. A press at (10,10) followed by
            ' a move to (15,12) shifts the form by (5,2).
            Location += New Size(e.Location.X - MoveForm_MousePosition.X, e.Location.Y - MoveForm_MousePosition.Y)
        End If
    End Sub

    Public Sub MoveForm_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If e.Button = MouseButtons.Left Then
            MoveForm = False
            Cursor = Cursors.Default
        End If
    End Sub


#End Region


    ''' <summary>
    ''' A custom frame is drawn with its top edge at y=8. The top line starts after the caption, so
    ''' a 60-pixel caption leaves a gap from x=6 to x=65. Errors during painting are ignored.
    ''' </summary>
    Private Sub GroupBox_Paint(sender As Object, e As PaintEventArgs) Handles GroupBox2.Paint, GroupBox1.Paint

        Try
            Dim g = e.Graphics
            With DirectCast(sender, GroupBox)
                Dim r As New Rectangle(Point.Empty, .Size)
                Dim sz As SizeF = e.Graphics.MeasureString(.Text.Trim, .Font)

                Using pen As New Pen(Color.SaddleBrown, 1F)
                    g.DrawLine(pen, New Point(0, 8), New Point(0, .Height + 2))
                    g.DrawLine(pen, New Point(0, 8), New Point(6, 8))
                    g.DrawLine(pen, New Point(0, .Height - 2), New Point(.Width - 1, .Height - 2))
                    g.DrawLine(pen, New Point(.Width - 1, .Height - 3), New Point(.Width - 1, 8))

                    g.DrawLine(pen, New Point(CInt(sz.Width) + 5, 8), New Point(.Width - 2, 8))
                End Using
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DataGridView1_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellDoubleClick
        ' Header clicks (row -1) are ignored, and so are double-clicks while Button2 is disabled.
        If e.RowIndex <> -1 AndAlso Me.Button2.Enabled Then

            If IsRunningAsUwp() Then
                ' Task.WaitAll blocks the UI thread until the downloads folder lookup finishes.
                Dim t = Task.Run(Async Function() Await GetDownloadFolder())
                Task.WaitAll(New Task() {t})
            End If

            ' Earlier outputs with the same base name are deleted first. Otherwise TargetExists
            ' would find them and ClassProgressHandler would skip writing.
            If Not String.IsNullOrEmpty(My.Settings.OFXuserDir) AndAlso
                IO.File.Exists(Path.Combine(My.Settings.OFXuserDir, Path.ChangeExtension(Me.DataGridView1(1, e.RowIndex).FormattedValue.ToString, "ofx"))) Then
                IO.File.Delete(Path.Combine(My.Settings.OFXuserDir, Path.ChangeExtension(Me.DataGridView1(1, e.RowIndex).FormattedValue.ToString, "ofx")))
            End If

            If Not String.IsNullOrEmpty(My.Settings.QIFuserDir) AndAlso
                IO.File.Exists(Path.Combine(My.Settings.QIFuserDir, Path.ChangeExtension(Me.DataGridView1(1, e.RowIndex).FormattedValue.ToString, "qif"))) Then
                IO.File.Delete(Path.Combine(My.Settings.QIFuserDir, Path.ChangeExtension(Me.DataGridView1(1, e.RowIndex).FormattedValue.ToString, "qif")))
            End If

            ' The row's Tag is passed as the source path, with a clone of FXTable and ProgressFlag
            ' for the progress reports.
            FileParser.ProcessFile(New Dictionary(Of String, Object) From {
                {"fpath", Me.DataGridView1.Rows(e.RowIndex).Tag}
                }, Me.FXTable.Clone, ProgressFlag)
        End If
    End Sub

#Region "Check for file existence"

    Private Function TargetExists(orig As String, target As String) As Boolean

        If IsRunningAsUwp() Then
            If Not IsNothing(DownloadsFolderUWP) Then
                ' Names are compared without extension, so "stmt.sta" matches "stmt.qif" but not
                ' "stmt2.qif". In this branch the target format is ignored and any matching file
                ' counts.
                Return Directory.GetFiles(DownloadsFolderUWP.Path).Where(Function(x) Path.GetFileNameWithoutExtension(x).Equals(Path.GetFileNameWithoutExtension(orig))).ToArray.Count > 0
            Else
                ' Without a resolved downloads folder, no target is reported, so writing proceeds.
                Return False
            End If
        Else
            ' The folder is chosen by target: "ofx" uses the OFX folder and anything else uses the
            ' QIF folder. Any extension in that folder counts as a match.
            Return Directory.GetFiles(If(target.Equals("ofx"), My.Settings.OFXuserDir, My.Settings.QIFuserDir)).Where(Function(x) Path.GetFileNameWithoutExtension(x).Equals(Path.GetFileNameWithoutExtension(orig))).ToArray.Count > 0
        End If

    End Function
#End Region

    ''' <summary>
    ''' Reports are handled by key. A missing or empty "path" only logs "main" or a default message.
    ''' "balances" takes precedence over "done", which takes precedence over "err" in the same
    ''' report.
    ''' </summary>
    Private Sub ClassProgressHandler(sender As Object, e As Dictionary(Of String, Object)) Handles ProgressFlag.ProgressChanged
        Dim fileName As String

        If Not e.ContainsKey("path") OrElse String.IsNullOrEmpty(e("path")) Then
            Me.MainLabel.AddItem(If(e.ContainsKey("main"), e("main"), "Error: No returned path."))
            Exit Sub
        End If

        ' Without "orig", the name comes from the path, so "C:\in\stmt.sta" gives "stmt.sta".
        fileName = If(e.ContainsKey("orig"), CStr(e("orig")), Path.GetFileName(CStr(e("path")))).Trim

        ' A row named fileName must already be in the grid, because rr is used below without a null
        ' check.
        Dim rr As DataGridViewRow = Me.DataGridView1.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(dr) dr.Cells(1).Value.Trim.Equals(fileName.Trim))
        If e.ContainsKey("Status") Then rr.Cells("Status").Value = e("Status")

        If e.ContainsKey("balances") Then

            ' In save-both mode, each format is checked and written on its own. When both targets
            ' exist, the QIF message is the one left in Status.
            If My.Settings.SaveBoth Then


                If Me.TargetExists(fileName, "ofx") Then
                    rr.Cells("Status").Value = "OK. OFX File exists."
                Else
                    Me.WriteOFXAsync(e)
                End If

                If Me.TargetExists(fileName, "qif") Then
                    rr.Cells("Status").Value = "OK. QIF file exists."
                Else
                    Me.WriteQIF(e)
                End If
            Else

                ' SaveFileType is compared case-sensitively with the exact captions stored by the
                ' radio handler.
                If My.Settings.SaveFileType.Equals("OFX") Then
                    If Not Me.TargetExists(fileName, "ofx") Then
                        Me.WriteOFXAsync(e)
                    Else
                        rr.Cells("Status").Value = "OK. OFX File exists."
                    End If
                End If

                If My.Settings.SaveFileType.Equals("QIF") Then
                    If Not Me.TargetExists(fileName, "qif") Then
                        Me.WriteQIF(e)
                    Else
                        rr.Cells("Status").Value = "OK. QIF file exists."
                    End If
                End If
            End If

        ElseIf e.ContainsKey("done") Then

            ' "PG" restores system colours. "OK" gives black text on light green. Any other value
            ' gives red text on the window colour.
            If e("done").Equals("PG") Then

                rr.DefaultCellStyle.ForeColor = SystemColors.ControlText
                rr.DefaultCellStyle.BackColor = SystemColors.Window
                rr.DefaultCellStyle.SelectionBackColor = SystemColors.ControlLight
                rr.DefaultCellStyle.SelectionForeColor = SystemColors.ControlText
            Else

                With rr
                    .DefaultCellStyle.ForeColor = If(e("done").Equals("OK"), Color.Black, Color.Red)
                    .DefaultCellStyle.BackColor = If(e("done").Equals("OK"), Color.LightGreen, SystemColors.Window)
                    .DefaultCellStyle.SelectionBackColor = If(e("done").Equals("OK"), Color.Green, Color.Red)
                    .DefaultCellStyle.SelectionForeColor = Color.White
                End With
            End If
        ElseIf e.ContainsKey("err") Then
            Me.MainLabel.AddItem(e("err"))
        End If
    End Sub
#Region "OFX creator"
    ''' <summary>
    ''' XML is turned into SGML-style OFX by removing the closing tags of leaf elements, those with
    ''' no child elements. For example,
    ''' "&lt;STMTTRN&gt;&lt;TRNAMT&gt;5&lt;/TRNAMT&gt;&lt;/STMTTRN&gt;" becomes
    ''' "&lt;STMTTRN&gt;&lt;TRNAMT&gt;5&lt;/STMTTRN&gt;". Empty leaves written as "&lt;X /&gt;" have
    ''' no closing tag and are unchanged.
    ''' </summary>
    Public Shared Function SgmlOFX(OFXstr As XElement) As String
        Dim lx As List(Of String)

        Dim gx = OFXstr.Descendants().Where(Function(x) x.Descendants().Count = 0)
        ' Distinct prevents the same closing tag from being searched for more than once. Each
        ' Replace call already removes every occurrence of its tag.
        lx = gx.Select(Function(x) "</" & x.Name.LocalName & ">").Distinct().ToList()

        Dim ofx = OFXstr.ToString
        For Each s As String In lx
            ofx = ofx.Replace(s, String.Empty)
        Next

        Return ofx
    End Function

#End Region

End Class
