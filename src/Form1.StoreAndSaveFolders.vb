' Ties the form's working state to the app's Microsoft Store licence and sets up the folders the
' app scans for statements and writes converted OFX and QIF files to. When the Store context
' reports a licence change, the handler queries the licence and records the real Downloads folder
' path. For a paid licence it may offer a rating prompt. It then awaits ConfirmSavePath before
' enabling the controls, clearing the grid, starting the background scan and pointing the file
' watcher at the scan folder. ConfirmSavePath uses the WinRT folder picker when IsRunningAsUwp is
' true; otherwise it reads Controlled Folder Access policy from the registry to decide whether the
' output folders must be replaced. Every choice is persisted in My.Settings, and the handler reads
' scanfolder right after ConfirmSavePath returns.
Imports System.Windows
Imports Windows.Storage
Imports Windows.Services.Store
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Store Licensing"
    ''' <summary>
    ''' Gets the Store context once and registers the licence handler for its changes.
    ''' </summary>
    Private Sub InitializeLicense()
        ' The Nothing check makes later calls reuse the same context, so the handler is attached
        ' only once and one licence change does not raise it several times.
        If context Is Nothing Then
            context = StoreContext.GetDefault()
            AddHandler context.OfflineLicensesChanged, AddressOf Context_OfflineLicensesChanged
        End If
    End Sub

    ''' <summary>
    ''' Learns the real path of this app's Downloads folder into DownloadsFolderUWP, and returns it,
    ''' through a probe file that is deleted at once.
    ''' </summary>
    Private Async Function GetDownloadFolder() As Task(Of StorageFolder)
        ' DownloadsFolder offers creation methods rather than a folder path, so the probe's parent
        ' directory is what reveals the real location; GenerateUniqueName avoids failing when a
        ' file of that name already exists.
        Dim probe As StorageFile = Await DownloadsFolder.CreateFileAsync("dummy.pkt", CreationCollisionOption.GenerateUniqueName)
        ' If the directory check fails, DownloadsFolderUWP keeps whatever value it already held,
        ' and that value is returned.
        If IO.Directory.Exists(IO.Path.GetDirectoryName(probe.Path)) Then
            DownloadsFolderUWP = Await StorageFolder.GetFolderFromPathAsync(IO.Path.GetDirectoryName(probe.Path))
        End If
        ' PermanentDelete bypasses the Recycle Bin, so the probe leaves nothing behind.
        Await probe.DeleteAsync(StorageDeleteOption.PermanentDelete)
        Return DownloadsFolderUWP
    End Function

    ''' <summary>
    ''' A Nothing sender is accepted: the context is initialised and used in its place, so this
    ''' method can also run outside the event.
    ''' </summary>
    Private Async Sub Context_OfflineLicensesChanged(sender As StoreContext, args As Object)

        Try
            If sender Is Nothing Then
                InitializeLicense()
                sender = context
            End If

            ' The status text is replaced by each branch and written to MainLabel at Cont.
            Dim message As String = "Ready ..."
            ' Reached when the context is still Nothing after InitializeLicense; the scanning
            ' controls and watcher are switched off and control jumps to Cont, skipping the
            ' licence query and the store-link lookup.
            If IsNothing(sender) Then
                message = "Licensing not activated."
                Button2.Enabled = False
                LinkLabel1.Enabled = False
                LinkLabel1.Text = String.Empty
                LinkLabel2.Visible = True
                FileSystemWatcher1.EnableRaisingEvents = False
                FileSystemWatcher1.Path = String.Empty
                GoTo Cont
            End If

            appLicense = Await context.GetAppLicenseAsync()

            ' Check if the license is active.
            If appLicense.IsActive Then
                ' Uses the same probe-file technique as GetDownloadFolder to capture the Downloads
                ' path.
                Dim testFile = Await DownloadsFolder.CreateFileAsync("dummy.pkt", CreationCollisionOption.GenerateUniqueName)
                If IO.Directory.Exists(IO.Path.GetDirectoryName(testFile.Path)) Then
                    DownloadsFolderUWP = Await StorageFolder.GetFolderFromPathAsync(IO.Path.GetDirectoryName(testFile.Path))
                End If
                Await testFile.DeleteAsync(StorageDeleteOption.PermanentDelete)

                ' A trial keeps the purchase link visible and reports the licence's ExpirationDate
                ' in the status line.
                If appLicense.IsTrial Then
                    LinkLabel2.Visible = True
                    message = String.Format("Trial Expiration: {0}", appLicense.ExpirationDate)
                Else
                    LinkLabel2.Visible = False
                    message = "Product is Licensed in MS Store"

                    ' Exceptions of the listed kinds from the settings conversions, the message
                    ' box or the rating task are swallowed, so a rating problem never stops the
                    ' flow reaching ConfirmSavePath.
                    Try

                        ' The first paid run seeds reviewDate with the current time as an OLE
                        ' Automation date, so the first prompt cannot appear until 15 days later.
                        If String.IsNullOrEmpty(My.Settings.reviewDate) Then
                            My.Settings.reviewDate = DateTime.Now.ToOADate
                            My.Settings.Save()
                        End If

                        If Not My.Settings.reviewCheck Then
                            ' OA dates count days in the whole part: a stored 45000.5 plus 15 days
                            ' gives 45015.5, so the prompt shows only once the current OA value
                            ' exceeds that.
                            If DateTime.FromOADate(My.Settings.reviewDate).AddDays(15).ToOADate < DateTime.Now.ToOADate Then
                                If Forms.MessageBox.Show(String.Format("Would you like to rate and / or review iCreateOFX MT940 to QIF and OFX Converter in the Microsoft Store?{0}If you choose not to proceed at this time, we'll remind you in a fortnight.", vbNewLine), "Rating & Review", Forms.MessageBoxButtons.YesNo, Forms.MessageBoxIcon.Question) = Forms.DialogResult.Yes Then
                                    ' The UI thread blocks until RateApp
                                    ' completes. A failure inside it surfaces as the
                                    ' AggregateException caught below.
                                    Dim goToStoreTask As Task(Of Boolean) = Task.Run(Function() RateApp())
                                    Task.WaitAll(New Task() {goToStoreTask})

                                    ' reviewCheck is set only when RateApp returns True, so a
                                    ' rating that does not complete still leads to later prompts.
                                    If goToStoreTask.Result Then
                                        My.Settings.reviewCheck = True
                                    End If
                                    message = "Thank you for rating the app."
                                End If
                                ' The date is reset after Yes or No alike, which produces the
                                ' fortnight delay promised in the prompt.
                                My.Settings.reviewDate = DateTime.Now.ToOADate
                                My.Settings.Save()
                            End If
                        End If

                    Catch ex As OverflowException
                    Catch ex2 As ComponentModel.InvalidEnumArgumentException
                    Catch ex3 As InvalidOperationException
                    Catch ex4 As ArgumentNullException
                    Catch ex5 As ArgumentException
                    Catch ex6 As AggregateException
                    End Try
                End If

                ' Awaited first because it may set scanfolder, which the scan and the watcher
                ' below rely on.
                Await ConfirmSavePath()

                Button2.Enabled = True
                LinkLabel1.Enabled = True
                ' Clearing first keeps a rescan from adding rows on top of a previous scan's rows.
                If DataGridView1.Rows.Count > 0 Then
                    DataGridView1.Rows.Clear()
                End If
                ' Builds one array of the scan folder's top-level files matching any of the three
                ' patterns and hands it to the worker; a missing folder throws here and is
                ' reported by the outer Catch.
                BackgroundWorker1.RunWorkerAsync(New String() {"*.mt940", "*.txt", "*.sta"}.SelectMany(Function(pat As String) IO.Directory.GetFiles(My.Settings.scanfolder, pat)).ToArray())

                ' FileSystem -->
                FileSystemWatcher1.EnableRaisingEvents = True
                ' The watcher follows the same folder that was just scanned.
                FileSystemWatcher1.Path = My.Settings.scanfolder.ToString

                Dim dirnames() As String = My.Settings.scanfolder.Split("\"c)
                ' Shortens the path for display: "C:\Work\Bank\Statements" splits into four parts
                ' and shows "C:\Work\ .... \Statements", "C:\Data" shows unchanged, and a path
                ' with no backslash gives an empty label.
                LinkLabel1.Text = If(dirnames.Count > 1, dirnames(0) & "\" & dirnames(1) & If(dirnames(1) = dirnames.Last, "", "\ .... \" & dirnames.Last), String.Empty)
            Else
                ' Not licensed -- exclude from running.
                LinkLabel2.Visible = True
                ' The inactive-licence path disables the same controls as the no-context path.
                message = "Store Licensing inactive."
                Button2.Enabled = False
                LinkLabel1.Enabled = False
                LinkLabel1.Text = String.Empty
                LinkLabel2.Visible = True
                FileSystemWatcher1.EnableRaisingEvents = False
            End If

            Try
                ' The store link feeds the purchase page; when the product is missing or the
                ' lookup throws, a fixed Store URI is used instead.
                Dim product = Await sender.GetStoreProductForCurrentAppAsync()

                ' Store link to this app to display a Purchase Store page.
                storeLink = If(IsNothing(product.Product), New Uri("https://www.microsoft.com/store/apps/9N4G3S4DLCJZ"), product.Product.LinkUri)

            Catch ex As Exception
                storeLink = New Uri("https://www.microsoft.com/store/apps/9N4G3S4DLCJZ")
            End Try

' Both the no-context path and the normal path end here so the status message is always posted.
Cont:
            MainLabel.AddItem(message)

        Catch ex As Exception
            ' Any failure not handled above is shown to the user instead of escaping the Async
            ' Sub.
            MessageBox.Show(ex.Message)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Makes sure the scan folder and the OFX and QIF output folders point at usable directories,
    ''' asking the user when they do not, and saves the result to My.Settings.
    ''' </summary>
    Private Async Function ConfirmSavePath() As Task

        ' Defaults mean Controlled Folder Access off, this app not allowed, and no protected
        ' folders, so later Contains checks work even if the registry key is absent.
        Dim access As Boolean = False
        Dim allowedapps As Boolean = False
        Dim aControlNames() As String = Array.Empty(Of String)()

        If IsRunningAsUwp() Then
            Dim directoryInfo As StorageFolder

            ' The picker appears only when no scan folder is stored or the stored one no longer
            ' exists.
            If String.IsNullOrEmpty(My.Settings.scanfolder) OrElse Not IO.Directory.Exists(My.Settings.scanfolder) Then
                Dim folderPicker As New Pickers.FolderPicker()
                folderPicker.SuggestedStartLocation = Pickers.PickerLocationId.DocumentsLibrary
                ' A WinRT picker shown from a desktop process needs an owner window, supplied here
                ' through IInitializeWithWindow from the main window handle.
                Dim hwnd As IntPtr = Process.GetCurrentProcess().MainWindowHandle
                CType(folderPicker, IInitializeWithWindow).Initialize(hwnd)
                ' FolderPicker requires at least one file type filter, or PickSingleFolderAsync
                ' throws.
                folderPicker.FileTypeFilter.Add("*")
                directoryInfo = Await folderPicker.PickSingleFolderAsync()

                ' Cancelling the picker leaves directoryInfo Nothing, so the scan folder falls
                ' back to the user's Documents folder.
                My.Settings.scanfolder = If(IsNothing(directoryInfo) OrElse IsNothing(directoryInfo.Path), Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), directoryInfo.Path)
            End If
            ' PrepareDownloadsFolder runs on a pool thread while the caller blocks until it
            ' finishes; settings are saved only after the wait.
            Dim svPath = Task.Run(AddressOf PrepareDownloadsFolder)
            Task.WaitAll(New Task() {svPath})
            My.Settings.Save()
        Else
            ' WinForms application.
            Dim reg As RegistryKey

            Try
                ' OpenSubKey returns Nothing when the policy key does not exist, leaving all three
                ' defaults in place.
                reg = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows Defender\Windows Defender Exploit Guard\Controlled Folder Access")
                If Not IsNothing(reg) Then
                    If reg.GetValueNames.Contains("EnableControlledFolderAccess") Then
                        MessageBox.Show(String.Format("EnableKey: {0}", reg.GetValue("EnableControlledFolderAccess")))
                        ' Controlled Folder Access counts as on when the policy value is 1 (a
                        ' DWORD, or the text "1") or empty.
                        access = CStr(reg.GetValue("EnableControlledFolderAccess")).Equals("1") OrElse String.IsNullOrEmpty(reg.GetValue("EnableControlledFolderAccess"))
                        ' ProtectedFolders supplies folder paths as value names;
                        ' AllowedApplications value names are executable paths reduced to file
                        ' names, so "C:\Tools\app.exe" matches when this assembly's manifest
                        ' module is named "app.exe".
                        For Each aControlName As String In reg.GetSubKeyNames
                            If aControlName.Equals("ProtectedFolders") AndAlso reg.OpenSubKey(aControlName).GetValueNames.Count > 0 Then
                                aControlNames = reg.OpenSubKey(aControlName).GetValueNames
                            ElseIf aControlName.Equals("AllowedApplications") AndAlso reg.OpenSubKey(aControlName).GetValueNames.Count > 0 Then
                                allowedapps = reg.OpenSubKey(aControlName).GetValueNames.Select(Function(c) IO.Path.GetFileName(c)).ToArray.Contains(System.Reflection.Assembly.GetExecutingAssembly.ManifestModule.Name)
                            End If
                        Next
                    End If
                End If

            Catch ex As ArgumentNullException
                ' Registry failures are only logged, with code Ex97; access stays False, so the
                ' non-protected branch below runs.
                MainLabel.AddItem(String.Format("Ex97:{0}", ex.Message))
            Catch ex2 As ObjectDisposedException
                MainLabel.AddItem(String.Format("Ex97:{0}", ex2.Message))
            Catch ex3 As Security.SecurityException
                MainLabel.AddItem(String.Format("Ex97:{0}", ex3.Message))
            End Try

            Dim filepath As String = Nothing

            ' Makes sure folder path exist.
            If access Then
                ' With Controlled Folder Access on, each output folder is replaced if it is
                ' missing, lies inside userDocuments, or is a protected folder this app is not
                ' allowed into.
                For Each outputType As String In New String() {"OFX", "QIF"}

                    Try
                        filepath = If(outputType.Equals("OFX"), My.Settings.OFXuserDir, My.Settings.QIFuserDir)

                        ' aControlNames.Contains matches whole path strings exactly, so only a
                        ' folder listed verbatim counts as protected here.
                        If Not IO.Directory.Exists(filepath) OrElse filepath.Contains(userDocuments) OrElse (aControlNames.Contains(filepath) AndAlso Not allowedapps) Then
                            With FolderBrowserDialog1
                                .Description = String.Format("Select folder to Save {0} files to.", outputType)

                                ' No sets the folder to the temporary directory; Yes followed by a
                                ' cancelled browse leaves the setting unchanged.
                                If MessageBox.Show(String.Format("You have enabled Controlled Folder Access on your system and the application cannot save to the folder set. Would you like to select a new folder?{0}{1}1. If you choose Yes, a folder browser dialog will be opened.{2}2. If you choose No, the path will be set to:{3}{4}{5}", vbNewLine, vbNewLine, vbNewLine, vbNewLine, vbNewLine, My.Computer.FileSystem.SpecialDirectories.Temp), String.Format("Location to save {0} files", outputType), MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.Yes Then
                                    If .ShowDialog() = Forms.DialogResult.OK Then
                                        If outputType.Equals("OFX") Then
                                            My.Settings.OFXuserDir = .SelectedPath
                                        Else
                                            My.Settings.QIFuserDir = .SelectedPath
                                        End If
                                    End If
                                Else
                                    If outputType.Equals("OFX") Then
                                        My.Settings.OFXuserDir = My.Computer.FileSystem.SpecialDirectories.Temp
                                    Else
                                        My.Settings.QIFuserDir = My.Computer.FileSystem.SpecialDirectories.Temp
                                    End If
                                End If
                                ' Clearing SelectedPath keeps the next output type, or the
                                ' scan-folder dialog below, from opening at this choice.
                                .SelectedPath = Nothing
                            End With
                        End If

                    Catch ex As Exception
                        ' A failure for one output type is logged with code Ex98 and the loop
                        ' still handles the other.
                        MainLabel.AddItem(String.Format("Ex98:{0}", ex.Message))
                    End Try
                Next

            Else
                For Each outputType As String In New String() {"OFX", "QIF"}

                    Try
                        filepath = If(outputType.Equals("OFX"), My.Settings.OFXuserDir, My.Settings.QIFuserDir)
                        ' An empty setting is filled from the form's OFXuserDir or QIFuserDir
                        ' field before the existence check.
                        If String.IsNullOrEmpty(filepath) Then
                            ' outputType: "OFX" or "QIF".
                            If outputType.Equals("OFX") Then
                                My.Settings.OFXuserDir = OFXuserDir
                            Else
                                My.Settings.QIFuserDir = QIFuserDir
                            End If
                            filepath = If(outputType.Equals("OFX"), My.Settings.OFXuserDir, My.Settings.QIFuserDir)
                        End If

                        If Not IO.Directory.Exists(filepath) Then
                            ' CreateDirectory also creates any missing parent folders; a failure
                            ' is logged with code Ex99.
                            IO.Directory.CreateDirectory(If(String.IsNullOrEmpty(filepath), If(outputType.Equals("OFX"), OFXuserDir, QIFuserDir), filepath))
                        End If

                    Catch ex As Exception
                        MainLabel.AddItem(String.Format("Ex99:{0}", ex.Message))
                    End Try
                Next

            End If

            filepath = Nothing

            ' Desktop counterpart of the picker above: the scan folder is asked for only when
            ' unset or missing.
            If String.IsNullOrEmpty(My.Settings.scanfolder) OrElse Not IO.Directory.Exists(My.Settings.scanfolder) Then
                Dim aResult As DialogResult
                With FolderBrowserDialog1
                    ' Descriptive text displayed above the tree view control in the dialog box.
                    .ShowNewFolderButton = False
                    .Description = "Select folder to scan for MT940 files."

                    aResult = .ShowDialog()
                    If aResult = Forms.DialogResult.OK Then
                        My.Settings.scanfolder = .SelectedPath

                        ' Tests if the selected folder is one of the protected folders to which the application is denied access.
                        If aControlNames.Contains(.SelectedPath) AndAlso Not allowedapps Then
                            MessageBox.Show(String.Format("You may not have permission to read from folder:{0}{1}{2}{3}If you are running Windows 10, this may be due to having folder access control enabled. You can either:{4}1. Allow the application to have read access to controlled access folders, or:{5}2. Disable the folder access control setting.", vbNewLine, userDocuments, vbNewLine, vbNewLine & vbNewLine, vbNewLine & vbNewLine, vbNewLine), "Set scan folder.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    Else
                        ' Cancelling the dialog falls back to the user's Documents folder.
                        My.Settings.scanfolder = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                    End If
                End With
            End If
        End If
        ' Persists the desktop branch's choices; in the picker branch the settings were already
        ' saved once and are saved again here.
        My.Settings.Save()

    End Function

End Class
