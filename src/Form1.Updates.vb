Imports System.IO
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Packaged, the click opens the store page through the Windows launcher. Otherwise it pings
    ''' the two servers and opens the buy page of the first that answers in the default browser, or
    ''' shows a connection error.
    ''' </summary>
    Private Async Sub LinkLabel2_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) _
        Handles LinkLabel2.LinkClicked
        If IsRunningAsUwp() Then
            ' Launch the store app to purchase a license.
            Try
                ' Task.Run runs the launch off the UI thread. Awaiting WhenAll brings any
                ' exception from the launch back here to the Catch below. The Boolean launch
                ' result is not used.
                Await Task.WhenAll(Task.Run(Async Function() As Task(Of Boolean)
                                          Dim result = Await Windows.System.Launcher.LaunchUriAsync(New _
                                              Uri("ms-windows-store://assoc/?ProductId=YOUR_PRODUCT_ID"))
                                          Return result
                                      End Function))

            Catch ex As Exception
                MainLabel.PushLast(String.Format("Err opening store: {0}", ex.Message))
            End Try
        Else
            ' The primary host is pinged again when the URL is picked. The UK page is chosen only
            ' when that second ping of the primary fails.
            If My.Computer.Network.Ping("galrinor.example") OrElse My.Computer.Network.Ping("galrinor-uk.example") Then
                Try
                    Process.Start(If(My.Computer.Network.Ping("galrinor.example"), "http://galrinor.example/buynow.html",
                                     "http://galrinor-uk.example/buynow.html"))
                Catch ex As Exception
                    ' Chr(13) & Chr(10) is a CR LF pair, which puts the exception message on its
                    ' own line under the heading.
                    MessageBox.Show(String.Format("Error starting browser.{0}{1}", Chr(13) & Chr(10), ex.Message),
                                    "Browser error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                MessageBox.Show(
                    "Unable to reach servers. Please ensure you are connected to the internet.",
                    "Network connection error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The update flow starts here and is skipped when packaged. It picks a reachable server, reads
    ''' the version list and compares its version with the running assembly. With the user's consent
    ''' it starts an async installer download into the downloads folder. UpdateCallback then sets
    ''' updateFlag and closes the form, and Form1_FormClosing runs the installer, so these three
    ''' must keep that order.
    ''' </summary>
    Private Sub FetchUpdate()
        Dim ServerName As String
        Dim versions As Byte()
        Dim latest As Version
        Dim downloadPath As String

        'Can't update windows store app.
        If IsRunningAsUwp() Then
            Exit Sub
        End If

        If My.Computer.Network.Ping("galrinor.example") OrElse My.Computer.Network.Ping("galrinor-uk.example") Then
            ServerName = If(My.Computer.Network.Ping("galrinor.example"), "galrinor.example", "galrinor-uk.example")
            ' The User-Agent follows "{AssemblyName} {Version}/{OSPlatform} {OSFullName}
            ' {OSVersion}; {UI culture};", giving the server the app version and OS details.
            Using s As New Net.WebClient
                s.Headers.Add("User-Agent", String.Format("{0} {1}/{2} {3} {4}; {5};", My.Application.Info.AssemblyName,
                                                          My.Application.Info.Version,
                                                          My.Computer.Info.OSPlatform,
                                                          My.Computer.Info.OSFullName,
                                                          My.Computer.Info.OSVersion,
                                                          My.Computer.Info.InstalledUICulture.DisplayName))
                s.Headers.Add("Accept-Language", "en-us,en;q=0.5")
                Try

                    MainLabel.AddItem("Checking for updates ... ")
                    downloadPath = GetDownloadsFolder()

                    ' The OLE Automation date of the current time makes each query string differ,
                    ' so a cached copy of the list is not returned. The bytes are read as ASCII
                    ' and split on LF, and the Trim below removes any trailing CR.
                    versions = s.DownloadData(New Uri($"https://{ServerName}/Downloads/Versions.txt?q={DateTime.Now.ToOADate()}"))
                    For Each line As String In System.Text.Encoding.ASCII.GetString(versions).Split(ControlChars.Lf)
                        'galriNor MT940 to OFX Converter,2.0.1.0,13 March 2013
                        If line.StartsWith("galriNor MT940") Then
                            latest = New Version(line.Split(","c)(1).Trim())
                            If latest > My.Application.Info.Version Then
                                MainLabel.AddItem("Update available.")
                                If MessageBox.Show(
                                        "An update is available for galriNor MT940 to QIF and OFX Converter." & ControlChars.Cr &
                                        "Would you like to download and install the update now?",
                                        "galriNor MT940 to QIF and OFX Converter Updates.",
                                        MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                                    MainLabel.AddItem("Downloading update ... ")

                                    ' The handlers are attached before the download starts, so
                                    ' progress and completion reach UpdateProgressCallback and
                                    ' UpdateCallback.
                                    AddHandler s.DownloadFileCompleted, AddressOf UpdateCallback
                                    AddHandler s.DownloadProgressChanged, AddressOf UpdateProgressCallback

                                    ' Any installer left from an earlier run is removed before the
                                    ' new one is written under the same name.
                                    If File.Exists(Path.Combine(downloadPath, "mt940update.exe")) Then _
                                        File.Delete(Path.Combine(downloadPath, "mt940update.exe"))

                                    ' The computer name is sent as the Upd query value, with
                                    ' "MT940Update" used when the name is empty.
                                    Dim updateUser As String = If(String.IsNullOrEmpty(My.Computer.Name),
                                                                  "MT940Update", My.Computer.Name)
                                    ' DownloadFileAsync returns at once, and the flow continues in
                                    ' the completion handler.
                                    s.DownloadFileAsync(
                                        New _
                                            Uri($"https://{ServerName}/Downloads/scripts/basicdownload.php?prod=MT940&Upd={updateUser}"),
                                        Path.Combine(downloadPath, "mt940update.exe"))
                                Else
                                    MainLabel.AddItem("Not updated. F12 for manual update.")
                                End If
                            ElseIf latest <= My.Application.Info.Version Then
                                MainLabel.AddItem("No updates available.")
                            End If

                            ' Only the first line for this product is used, and later matching
                            ' lines are ignored.
                            Exit For
                        End If
                    Next

                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Error fetching update.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            End Using
        Else
            MessageBox.Show("Unable to reach servers. Please ensure you are connected to the internet.",
                            "Network connection error.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' The function name is used as the result variable. Both FetchUpdate and Form1_FormClosing
    ''' call this, so the installer is looked for where it was saved as long as the folder's
    ''' existence does not change in between.
    ''' </summary>
    Private Function GetDownloadsFolder() As String
        GetDownloadsFolder = System.Environment.ExpandEnvironmentVariables("%USERPROFILE%\Downloads")
        If Not Directory.Exists(GetDownloadsFolder) Then Return My.Application.Info.DirectoryPath
    End Function

    ''' <summary>
    ''' e.ProgressPercentage runs from 0 to 100, giving text such as "Downloading update ... 42%
    ''' Completed.".
    ''' </summary>
    Public Sub UpdateProgressCallback(sender As Object, e As System.Net.DownloadProgressChangedEventArgs)
        MainLabel.PushLast(String.Format("Downloading update ... {0}% Completed.", e.ProgressPercentage))
    End Sub

    ''' <summary>
    ''' When only cancelled, e.Error is Nothing, so the message part is empty. On success, setting
    ''' updateFlag before Close is what lets Form1_FormClosing start the installer.
    ''' </summary>
    Public Sub UpdateCallback(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        ' A failed or cancelled download is not installed, and the window stays.
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            MainLabel.PushLast($"ERR: Update not downloaded. {e.Error?.Message}")
            Exit Sub
        End If
        MainLabel.PushLast("Ready to install update ... ")
        updateFlag = True
        Me.Close()
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' SystemEvents events are static, so the handler is detached to stop them referencing the
        ' closing form.
        RemoveHandler SystemEvents.DisplaySettingsChanged, AddressOf SystemEvents_DisplaySettingsChanged
        My.Settings.Save()

        ' The installer starts only when not packaged, when a completed download set updateFlag,
        ' and when the file is still in the downloads folder.
        If Not IsRunningAsUwp() AndAlso updateFlag AndAlso
            File.Exists(Path.Combine(GetDownloadsFolder(), "mt940update.exe")) Then
            ' For example, an app folder under the user's local application data gives the
            ' arguments "/S /currentuser", and any other folder gives "/S /allusers".
            Try
                'Run update with /S for silent install.
                'Installed under the user's local application data, it is updated for the current
                'user only, and other users are not affected; otherwise it is updated for all users.
                Process.Start(Path.Combine(GetDownloadsFolder(), "mt940update.exe"),
                              $"/S {If(My.Application.Info.DirectoryPath.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)), "/currentuser", "/allusers")}")

            Catch ex As ObjectDisposedException
                ' Only the exception types listed here are caught, and each one just puts its
                ' message on the label while the form goes on closing.
                MainLabel.PushLast($"ERR: {ex.Message}")
            Catch ex As InvalidOperationException
                MainLabel.PushLast($"ERR: {ex.Message}")
            Catch ex As Global.System.ComponentModel.Win32Exception
                MainLabel.PushLast($"ERR: {ex.Message}")
            Catch ex As FileNotFoundException
                MainLabel.PushLast($"ERR: {ex.Message}")
            Catch ex As ArgumentNullException
                ' ArgumentNullException derives from ArgumentException, so it must stay above it
                ' to be reachable.
                MainLabel.PushLast($"ERR: {ex.Message}")
            Catch ex As ArgumentException
                MainLabel.PushLast($"ERR: {ex.Message}")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The task is not awaited, so the handler returns at once, and the Catch blocks see only
    ''' exceptions raised while the task is being created.
    ''' </summary>
    Private Sub LinkLabel3_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel3.LinkClicked
        Try
            Task.WhenAll(Task.Run(Async Function() As Task(Of Boolean)
                                      Dim result = Await Windows.System.Launcher.LaunchUriAsync(New _
                                          Uri("ms-windows-store://review/?ProductId=YOUR_PRODUCT_ID"))
                                      Return result
                                  End Function))
        Catch ex As ArgumentNullException
            MainLabel.PushLast($"ERR: {ex.Message}")
        Catch ex As ArgumentException
            MainLabel.PushLast($"ERR: {ex.Message}")
        End Try
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only on an explicit Dispose, not from finalization. Finally
            ' makes the base Dispose run even if releasing them throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
