' Handles function-key shortcuts, scan-folder selection and the opening of save folders for a form
' that lists statement files. Folder choices persist in My.Settings. The scan folder feeds
' LinkLabel1, FileSystemWatcher1 and BackgroundWorker1, and the worker receives the paths of
' top-level *.mt940, *.txt and *.sta files. When IsRunningAsUwp is true, the Downloads path is
' learned by creating a uniquely named probe file, reading its directory and deleting the file.
' The save-folder links call ConfirmSavePath when their setting is empty and then read the setting
' again.
Imports System.IO
Imports Windows.Storage
Imports Windows.System

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only F12, F8, F6 and F3 have branches; any other key does nothing.
    ''' </summary>
    Private Async Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyData
            Case Keys.F12
                If Not IsRunningAsUwp() Then
                    Call FetchUpdate()
                End If
            Case Keys.F8
                If IsRunningAsUwp() Then
                    If storeTest Then
                        ' GenerateUniqueName stops the probe from colliding with an existing file;
                        ' it exists only to reveal the Downloads path.
                        Dim probe As StorageFile = Await DownloadsFolder.CreateFileAsync("dummy.pkt", CreationCollisionOption.GenerateUniqueName)
                        ' DownloadsFolderUWP changes only when System.IO can see that directory;
                        ' otherwise it keeps its earlier value.
                        If Directory.Exists(Path.GetDirectoryName(probe.Path)) Then
                            DownloadsFolderUWP = Await StorageFolder.GetFolderFromPathAsync(Path.GetDirectoryName(probe.Path))
                        End If
                        Await probe.DeleteAsync(StorageDeleteOption.PermanentDelete)
                        Await ConfirmSavePath()
                        Button2.Enabled = True
                        LinkLabel1.Enabled = True
                        LinkLabel1.Text = My.Settings.scanfolder
                        FileSystemWatcher1.Path = My.Settings.scanfolder.ToString
                        ' The grid is emptied before the rescan so old rows are not listed
                        ' alongside the new results.
                        If DataGridView1.Rows.Count > 0 Then
                            DataGridView1.Rows.Clear()
                        End If
                        FileSystemWatcher1.EnableRaisingEvents = True
                        ' SelectMany joins the results of the three patterns in pattern order;
                        ' Directory.GetFiles throws if scanfolder does not exist.
                        BackgroundWorker1.RunWorkerAsync(New String() {"*.mt940", "*.txt", "*.sta"}.SelectMany(Function(x) System.IO.Directory.GetFiles(My.Settings.scanfolder, x, System.IO.SearchOption.TopDirectoryOnly)).ToArray)

                        MainLabel.AddItem("Win Store testing mode.")
                    End If
                End If
            Case Keys.F6
                If Not IsRunningAsUwp() Then
                    Validation.ShowDialog()
                End If
            Case Keys.F3
                Try
                    ' Exceptions are swallowed so that a failing ConfirmSavePath cannot escape
                    ' this Async Sub.
                    Await ConfirmSavePath()
                Catch ex As Exception
                End Try
        End Select
    End Sub

    Private Async Function RateApp() As Task(Of Boolean)
        Dim result As Windows.Services.Store.StoreProductResult = Await context.GetStoreProductForCurrentAppAsync()
        ' The constant is used when the store returns no product or no StoreId.
        Return Await Launcher.LaunchUriAsync(New Uri(String.Format("ms-windows-store://review/?ProductId={0}", If(IsNothing(result.Product) OrElse IsNothing(result.Product.StoreId), "YOUR_STORE_PRODUCT_ID", result.Product.StoreId))))
    End Function

    Private Async Function PrepareDownloadsFolder() As Task(Of Boolean)
        Dim dummyFile As StorageFile = Await DownloadsFolder.CreateFileAsync("dummy.txt", CreationCollisionOption.GenerateUniqueName)
        ' showtoast holds today's OLE date as text, which is a whole day count because Date.Today
        ' has no time part, so the toast appears at most once per calendar day.
        If String.IsNullOrEmpty(My.Settings.showtoast) OrElse Not My.Settings.showtoast.Equals(CStr(Date.Today.ToOADate())) Then
            ShowToast(Path.GetDirectoryName(dummyFile.Path))
            My.Settings.showtoast = CStr(Date.Today.ToOADate())
        End If
        ' Each save folder falls back to Downloads only when its setting is empty or names a
        ' directory that no longer exists.
        If String.IsNullOrEmpty(My.Settings.OFXuserDir) OrElse Not Directory.Exists(My.Settings.OFXuserDir) Then
            My.Settings.OFXuserDir = Path.GetDirectoryName(dummyFile.Path)
        End If
        If String.IsNullOrEmpty(My.Settings.QIFuserDir) OrElse Not Directory.Exists(My.Settings.QIFuserDir) Then
            My.Settings.QIFuserDir = Path.GetDirectoryName(dummyFile.Path)
        End If
        My.Settings.Save()
        ' The settings are saved before the probe is deleted, so the stored paths do not depend on
        ' the delete succeeding.
        Await dummyFile.DeleteAsync(StorageDeleteOption.PermanentDelete)
        Return True
    End Function

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If IsRunningAsUwp() Then
            ' The picker runs on a pool thread while the UI thread blocks in WaitAll, so the
            ' scanfolder read below comes after the picker has finished.
            Dim pickerTask = Task.Run(Async Function()
                                          Await Task.WhenAll(New Task() {UWP_Picker()})
                                      End Function)
            Task.WaitAll(New Task() {pickerTask})

            DataGridView1.Rows.Clear()
            LinkLabel1.Text = My.Settings.scanfolder
            BackgroundWorker1.RunWorkerAsync(New String() {"*.mt940", "*.txt", "*.sta"}.SelectMany(Function(filter) IO.Directory.GetFiles(My.Settings.scanfolder, filter, IO.SearchOption.TopDirectoryOnly)).ToArray)
        Else
            ' Only this desktop branch stores the folder itself and repoints FileSystemWatcher1.
            Using frm As New FolderBrowserDialog() With {
          .Description = "MT940 - Select Folder"
            }
                If frm.ShowDialog = DialogResult.OK Then
                    DataGridView1.Rows.Clear()
                    My.Settings.scanfolder = frm.SelectedPath()
                    My.Settings.Save()
                    LinkLabel1.Text = My.Settings.scanfolder
                    FileSystemWatcher1.Path = My.Settings.scanfolder
                    BackgroundWorker1.RunWorkerAsync(New String() {"*.mt940", "*.txt", "*.sta"}.SelectMany(Function(filter) IO.Directory.GetFiles(My.Settings.scanfolder, filter, IO.SearchOption.TopDirectoryOnly)).ToArray)
                End If
            End Using
        End If
    End Sub

    Private Async Sub SaveFolderLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel5.LinkClicked, LinkLabel4.LinkClicked
        Dim lbl As LinkLabel = CType(sender, LinkLabel)
        Try
            ' LinkLabel5 maps to the OFX folder; any other sender, here LinkLabel4, maps to the
            ' QIF folder.
            Dim userDir As String = If(lbl.Name.Equals("LinkLabel5"), My.Settings.OFXuserDir, My.Settings.QIFuserDir)

            If String.IsNullOrEmpty(userDir) Then
                'Select default folder, then open the folder it set.
                Await Task.WhenAll({
                    Task.Run(Async Function() As Task(Of Boolean)
                                 Await ConfirmSavePath()
                                 Return True
                             End Function)
                        })
                ' The setting is read again because ConfirmSavePath may have filled it.
                userDir = If(lbl.Name.Equals("LinkLabel5"), My.Settings.OFXuserDir, My.Settings.QIFuserDir)
            End If

            Await Task.WhenAll({
                Task.Run(Sub() OpenFolder(userDir))
                    })
        Catch argexc As ArgumentNullException
            ' This catch must stay before the ArgumentException one, since ArgumentNullException
            ' derives from ArgumentException.
            MainLabel.PushLast($"ERR: {argexc.Message}")
        Catch argexc As ArgumentException
            MainLabel.PushLast($"ERR: {argexc.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Opens a save folder in the desktop's file browser, as LinkLabel1 opens the scan folder.
    ''' </summary>
    Private Sub OpenFolder(userDir As String)
        Try
            ' Errors are reported to MainLabel instead of being thrown, so the caller's task
            ' completes normally.
            Process.Start(userDir)
        Catch ex As Exception
            MainLabel.PushLast($"ERR: {ex.Message}")
        End Try
    End Sub

End Class
