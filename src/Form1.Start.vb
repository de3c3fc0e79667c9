' Runs the startup checks and then starts scanning for MT940 statements. It first makes sure there
' is a readable folder to scan and writable folders for QIF and OFX output, prompting with dialogs
' and saving each choice to My.Settings. It then branches on the progress report's UserState: the
' licensed path and an unexpired trial both enable the UI and FileSystemWatcher1, run the weekly
' update check and ConfirmSavePath, then hand the matching files to BackgroundWorker1, while an
' expired trial disables them. UWP_Picker is a WinRT alternative for choosing the scan folder.
' DeleteUWP clears old OFX/QIF files from DownloadsFolderUWP and reports each deletion through
' ProgressFlag.
Imports System.ComponentModel
Imports System.IO
Imports Windows.UI.Popups
Imports Windows.Storage.Pickers
Imports Windows.Storage

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Reacts to user_settable defaults
    ''' </summary>
    Private Async Sub OnBoard_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles OnBoard.ProgressChanged
        ' The scan folder is replaced if it is blank, missing or fails DirectoryCheck with False;
        ' the messages below treat False as a read check and True as a write check.
        If String.IsNullOrEmpty(My.Settings.scanfolder) OrElse Not Directory.Exists(My.Settings.scanfolder) OrElse Not DirectoryCheck(My.Settings.scanfolder, False) Then
            ' The Documents path is tried silently before the user is asked to pick a folder.
            If Directory.Exists(userDocuments) AndAlso DirectoryCheck(userDocuments, False) Then
                My.Settings.scanfolder = userDocuments
            Else
                MessageBox.Show($"Unable to scan folder:{vbCrLf}{userDocuments}{vbCrLf}{vbCrLf}Please select folder to scan for MT940 files.", "Set scan folder.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                With FolderBrowserDialog1
                    .ShowNewFolderButton = False
                    .Description = "Select folder to scan."
                    If .ShowDialog(Me) = DialogResult.OK Then
                        My.Settings.scanfolder = .SelectedPath
                        ' The chosen path is saved before this check, so an unreadable choice is
                        ' kept and the user is told to change it after loading.
                        If Not DirectoryCheck(.SelectedPath, False) Then
                            MessageBox.Show($"You do not have permission to read from folder:{vbCrLf}{ .SelectedPath}{vbCrLf}{vbCrLf & vbCrLf}Re-select a folder to which you have permissions after the program loads. If you are running Windows 10, this may be due to having you folder access control enabled, you can either:{vbCrLf & vbCrLf}1. Allow the application to have read access to controlled access folders, or:{vbCrLf}2. Disable the folder access control setting.", "Set scan folder.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    End If
                End With
            End If
            ' The save runs on every branch inside this block, including a cancelled dialog, which
            ' leaves scanfolder unchanged for the reset further down.
            My.Settings.Save()
        End If

        If String.IsNullOrEmpty(My.Settings.QIFuserDir) OrElse Not Directory.Exists(My.Settings.QIFuserDir) OrElse Not DirectoryCheck(My.Settings.QIFuserDir, True) Then
            MessageBox.Show($"The path to save QIF files is either invalid or you do not have permission(s) to write to it.{vbCrLf}Please select folder to save QIF files.", "Folder to save QIF files.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            With FolderBrowserDialog1
                .ShowNewFolderButton = False
                .Description = "Select folder to save QIF files."
                ' The loop repeats until the user picks a writable folder or cancels, so a folder
                ' that fails DirectoryCheck is never stored.
                Do
                    If .ShowDialog(Me) = DialogResult.OK Then
                        If DirectoryCheck(.SelectedPath, True) Then
                            My.Settings.QIFuserDir = .SelectedPath
                            QIFuserDir = .SelectedPath
                            My.Settings.Save()
                            Exit Do
                        Else
                            MessageBox.Show($"You selected folder: {(.SelectedPath)} {vbCrLf}You do not have write permissions to this folder, please re-select.", "Write permission error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        ' Cancelling stores an empty path, so this prompt appears again on the
                        ' next start.
                        My.Settings.QIFuserDir = String.Empty
                        My.Settings.Save()
                        Exit Do
                    End If
                Loop
            End With
        End If

        If String.IsNullOrEmpty(My.Settings.OFXuserDir) OrElse Not Directory.Exists(My.Settings.OFXuserDir) OrElse Not DirectoryCheck(My.Settings.OFXuserDir, True) Then
            MessageBox.Show($"The path to save OFX files is either invalid or you do not have permission(s) to write to it.{vbCrLf}Please select folder to save OFX files.", "Folder to save OFX files.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            With FolderBrowserDialog1
                .ShowNewFolderButton = False
                .Description = "Select folder to save OFX files."
                Do
                    If .ShowDialog(Me) = DialogResult.OK Then
                        If DirectoryCheck(.SelectedPath, True) Then
                            My.Settings.OFXuserDir = .SelectedPath
                            OFXuserDir = .SelectedPath
                            My.Settings.Save()
                            Exit Do
                        Else
                            MessageBox.Show($"You selected folder: {(.SelectedPath)} {vbCrLf}You do not have write permissions to this folder, please re-select.", "Write permission error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        My.Settings.OFXuserDir = String.Empty
                        My.Settings.Save()
                        Exit Do
                    End If
                Loop
            End With
        End If

        Try
            ' This is a last fallback for a cancelled or unusable choice above, so the watcher,
            ' link label and file scan below always get some path.
            If String.IsNullOrEmpty(My.Settings.scanfolder.Trim) OrElse Not Directory.Exists(My.Settings.scanfolder) Then
                My.Settings.scanfolder = userDocuments
            End If
            If CType(e.UserState, Boolean) Then 'User_state is used to differentiate sub-classed worker runAsync calls. This sub hears all progress changes, but can be controlled.
                FileSystemWatcher1.EnableRaisingEvents = True
                FileSystemWatcher1.Path = My.Settings.scanfolder.ToString()
                Button2.Enabled = True
                LinkLabel1.Enabled = True
                LinkLabel1.Text = My.Settings.scanfolder
                LinkLabel2.Visible = False
                MainLabel.AddItem("Product is Licensed.")
                ' Stored values are OA dates, so the difference counts days. Example: a stored
                ' 45000.75 and today 45008 give 7.25, which is over 7, so the check runs and the
                ' stamp is renewed.
                If _
                    String.IsNullOrEmpty(My.Settings.UpdateCheck) OrElse
                    (DateTime.Today.ToOADate() - CDbl(My.Settings.UpdateCheck)) > 7 Then
                    My.Settings.UpdateCheck = DateTime.Now.ToOADate.ToString

                    FetchUpdate()
                End If

                ' This is awaited so the save path is settled before the worker starts producing
                ' output.
                Await ConfirmSavePath()

                ' Only the top level of the scan folder is searched, and the results for the three
                ' patterns are joined into one array for the worker's argument.
                BackgroundWorker1.RunWorkerAsync({"*.mt940", "*.txt", "*.sta"}.SelectMany(Function(x) Directory.GetFiles(My.Settings.scanfolder, x, SearchOption.TopDirectoryOnly)).ToArray)
            Else
                LinkLabel2.Visible = True
                Dim filePath = IO.Path.Combine(
Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "galriNor")
                ' The trial start is the earlier of the stored prodStrap OA date (today if it is
                ' blank) and the creation time of the license file, so either one can shorten the
                ' trial.
                Dim days = {CDbl(If(Not String.IsNullOrEmpty(My.Settings.prodStrap), My.Settings.prodStrap, DateTime.Today.ToOADate().ToString)), File.GetCreationTime($"{filePath}\MT940License.lic").ToOADate()}.Min(Function(x) x)
                ' Example: a start of 44995 and today 45010 give 15 elapsed days, which is not
                ' over 30, so the trial branch below runs.
                If DateTime.Today.ToOADate - days > 30 Then
                    Button2.Enabled = False
                    LinkLabel1.Enabled = False
                    LinkLabel1.Text = String.Empty
                    MainLabel.AddItem("30 day trial expired.")
                    FileSystemWatcher1.EnableRaisingEvents = False

                Else
                    Button2.Enabled = True
                    LinkLabel1.Enabled = True
                    LinkLabel1.Text = My.Settings.scanfolder
                    ' With 15 days elapsed this shows "Trial has 15 days to expire."; the "s" is
                    ' dropped only when exactly 1 day remains.
                    MainLabel.AddItem(
                        $"Trial has {30 - (DateTime.Today.ToOADate - days):N0} day{If(30 - (DateTime.Today.ToOADate - days) = 1, String.Empty, "s")} to expire.")

                    If _
                        String.IsNullOrEmpty(My.Settings.UpdateCheck) OrElse
                        (DateTime.Today.ToOADate() - CDbl(My.Settings.UpdateCheck)) > 7 Then
                        My.Settings.UpdateCheck = DateTime.Now.ToOADate.ToString

                        FetchUpdate()
                    End If


                    LinkLabel1.Text = My.Settings.scanfolder
                    FileSystemWatcher1.Path = My.Settings.scanfolder
                    FileSystemWatcher1.EnableRaisingEvents = True

                    Await ConfirmSavePath()

                    BackgroundWorker1.RunWorkerAsync({"*.mt940", "*.txt", "*.sta"}.SelectMany(Function(x) Directory.GetFiles(My.Settings.scanfolder, x, SearchOption.TopDirectoryOnly)).ToArray)
                End If
            End If
        Catch ex As Exception
            MainLabel.AddItem($"Er1: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the WinRT folder picker, stores the chosen scan folder (or Documents if nothing usable
    ''' is set) and points FileSystemWatcher1 at it.
    ''' </summary>
    Private Async Function UWP_Picker() As System.Threading.Tasks.Task 'picks folder
        ' Create a folder picker
        Dim StorageFolderPicker As New FolderPicker()

        StorageFolderPicker.SuggestedStartLocation = PickerLocationId.DocumentsLibrary

        ' A WinRT picker in a desktop process has to be given an owner window through
        ' IInitializeWithWindow before it is shown.
        CType(StorageFolderPicker, IInitializeWithWindow).Initialize(Process.GetCurrentProcess.MainWindowHandle)

        ' FolderPicker needs at least one file type filter before it can be shown, so "*" is
        ' added.
        StorageFolderPicker.FileTypeFilter.Add("*")

        'Watch this, it can return Nothing...
        Dim userFolder As StorageFolder = Await StorageFolderPicker.PickSingleFolderAsync
        ' Process selected folder
        If Not IsNothing(userFolder) AndAlso Not IsNothing(userFolder.Path) Then
            ' A cancelled picker leaves the current scan folder alone unless it is null or
            ' missing, which is handled by the next branch.
            My.Settings.scanfolder = userFolder.Path
        ElseIf IsNothing(My.Settings.scanfolder) OrElse Not Directory.Exists(My.Settings.scanfolder) Then
            My.Settings.scanfolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            Dim msgDlg As New MessageDialog($"You have not chosen a folder to monitor / scan. Default has been set to:{vbCrLf}{vbCrLf}{Environment.GetFolderPath(Environment.SpecialFolder.Personal)}")
            CType(msgDlg, IInitializeWithWindow).Initialize(Process.GetCurrentProcess.MainWindowHandle)
            Await msgDlg.ShowAsync
        End If
        My.Settings.Save()

        ' The watcher is re-pointed after the save, so it always follows the stored setting.
        FileSystemWatcher1.Path = My.Settings.scanfolder.ToString()

        FileSystemWatcher1.EnableRaisingEvents = True

    End Function


    ''' <summary>
    ''' Deletes files whose type contains "ofx" or "qif" from DownloadsFolderUWP. targetPath
    ''' supplies only the "orig" file name shown in each progress report, and any exception ends the
    ''' deletion without a report.
    ''' </summary>
    Private Async Function DeleteUWP(targetPath As String) As Task

        Try
            If Not IsNothing(DownloadsFolderUWP) Then
                Dim FileExtension = {"ofx", "qif"} 'Delete all existing relevant files in the download folder.

                For Each fileExt As String In FileExtension

                    ' The folder is listed again for each extension, so the second pass sees the
                    ' folder as it is after the first pass's deletions.
                    Dim dlFiles = Await DownloadsFolderUWP.GetFilesAsync
                    ' The match is a lower-cased substring test on FileType, which includes the
                    ' dot, so ".OFX" matches "ofx".
                    Dim filterFile = dlFiles.Where(Function(f) f.FileType.ToLower.Contains(fileExt))

                    For Each fileFilter In filterFile
                        ' Each file is reported with done set to "PG" before it is deleted, so the
                        ' status shows which file is being removed.
                        CType(ProgressFlag, IProgress(Of Dictionary(Of String, Object))).Report(New Dictionary(Of String, Object) From {
                                                {"path", fileFilter.Path},
                                                {"orig", IO.Path.GetFileName(targetPath)},
                                                {"done", "PG"},
                                                {"Status", $"OK. Deleting existing {fileExt.ToUpper} file {fileFilter.Name} ..."}})
                        ' StorageDeleteOption.Default sends the file to the Recycle Bin where
                        ' possible instead of deleting it permanently.
                        Await fileFilter.DeleteAsync(StorageDeleteOption.Default)
                    Next fileFilter
                Next
            End If

        Catch
        End Try


    End Function

End Class
