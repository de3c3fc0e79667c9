' Stands in for the Windows Runtime type Windows.System.Launcher: the URI or file is handed to the
' desktop's opener through Process.Start with UseShellExecute. Debian's Mono 6.8 starts only
' executables this way (it no longer falls back to xdg-open, mono/mono#19836), so for a URI or a
' document it answers False here.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Threading.Tasks
Imports Windows.Storage

Namespace Windows.System

    Public NotInheritable Class Launcher

        Private Sub New()
        End Sub

        Public Shared Function LaunchUriAsync(uri As Uri) As Task(Of Boolean)
            Return Task.FromResult(Open(uri.AbsoluteUri))
        End Function

        Public Shared Function LaunchFileAsync(file As StorageFile) As Task(Of Boolean)
            Return Task.FromResult(Open(file.Path))
        End Function

        ''' <summary>
        ''' True when the opener started; False when nothing here can open target.
        ''' </summary>
        Private Shared Function Open(target As String) As Boolean
            Try
                Using Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})
                End Using
                Return True
            Catch ex As Win32Exception
                Return False
            End Try
        End Function

    End Class

End Namespace
