Imports System.IO

''' <summary>
''' Runs against the stand-in vendor server (stubs/UpdateServer, set up by its setup.sh).
''' </summary>
Public Class UpdateTests

    ''' <summary>
    ''' Writes a one-line versions file (name, version, date) and starts the server under mono with
    ''' that file, an installer path (the built installer unless one is given) and a certificate; it
    ''' returns only after the first output line starts with "UpdateServer:", and the caller must
    ''' kill the process.
    ''' </summary>
    Private Shared Function StartServer(p As Program, version As String, Optional installer As String = Nothing) As Process
        Dim stubs = Ui.Find(Path.Combine("stubs", "UpdateServer"))
        Dim versions = Path.Combine(p.Root, "Versions.txt")
        File.WriteAllText(versions, $"galriNor MT940 to OFX Converter,{version},13 March 2013{vbLf}")
        Dim server = Process.Start(New ProcessStartInfo("mono", $"""{stubs}/bin/Debug/net48/UpdateServer.exe"" ""{versions}"" ""{If(installer, $"{stubs}/Installer/bin/Debug/net48/mt940update.exe")}"" ""{stubs}/cert/server.pfx""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.StartsWith("UpdateServer:", server.StandardOutput.ReadLine())
        Return server
    End Function

    <Fact>
    Public Sub WeeklyCheckAtStartFindsNoNewerVersionThenScans()
        Using p As New Program()
            ' Offers the app's own version, so the check finds nothing newer.
            Dim server = StartServer(p, GetType(MT940Parser.Form1).Assembly.GetName().Version.ToString())
            Try
                ' Eight days back, more than a week, so the start runs an update check.
                Program.Settings.UpdateCheck = CStr(Date.Today.AddDays(-8).ToOADate)
                p.Open()
                Assert.Contains("No updates available.", p.Lines)
                ' The no-updates line must come before the first scan-result line.
                Assert.True(Array.IndexOf(p.Lines.ToArray(), "No updates available.") < Array.IndexOf(p.Lines.ToArray(), p.Lines.First(Function(l) l.StartsWith("Found "))))
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub F12DownloadsANewerVersionAndStartsItOnClose()
        Using p = New Program().Open()
            Dim server = StartServer(p, "99.0.0.0")
            Directory.CreateDirectory(Path.Combine(p.Root, "Downloads"))
            Try
                ' Yes accepts the update; the window then closes and the installer is started with
                ' "/S /allusers", as its log in Downloads shows.
                Ui.Answer = DialogResult.Yes
                Ui.CallPrivate(p.Form, "Form1_KeyDown", p.Form, New KeyEventArgs(Keys.F12))
                Assert.Contains(Ui.Boxes, Function(b) b.StartsWith("galriNor MT940 to QIF and OFX Converter Updates."))
                Assert.True(Ui.WaitFor(Function() p.Form.IsDisposed))
                Dim log = Path.Combine(p.Root, "Downloads", "mt940update.log")
                Assert.True(Ui.WaitFor(Function() File.Exists(log)))
                Assert.Equal("mt940update stand-in started: /S /allusers", File.ReadAllText(log).Trim())
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub F12WithAFailedDownloadInstallsNothingAndTheWindowStays()
        Using p = New Program().Open()
            ' Points at a file that does not exist under Root, so the download fails.
            Dim server = StartServer(p, "99.0.0.0", Path.Combine(p.Root, "missing.exe"))
            Try
                Ui.Answer = DialogResult.Yes
                Ui.CallPrivate(p.Form, "Form1_KeyDown", p.Form, New KeyEventArgs(Keys.F12))
                Assert.True(Ui.WaitFor(Function() p.Lines.Any(Function(l) l.StartsWith("ERR: Update not downloaded."))), String.Join(" | ", p.Lines))
                Assert.False(Ui.Run(Function() p.Form.IsDisposed))
            Finally
                server.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub F12WithTheServerDownShowsItsErrorAndTheWindowStays()
        Using p = New Program().Open()
            ' No server is started here, so the fetch fails, an error box is shown, and the window
            ' stays visible and usable.
            Ui.CallPrivate(p.Form, "Form1_KeyDown", p.Form, New KeyEventArgs(Keys.F12))
            Assert.Contains(Ui.Boxes, Function(b) b.StartsWith("Error fetching update."))
            Assert.True(Ui.Run(Function() p.Form.Visible AndAlso p.Form.Button2.Enabled))
        End Using
    End Sub
End Class
