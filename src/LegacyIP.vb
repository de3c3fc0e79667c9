Imports System.ComponentModel
Imports System.IO

''' <summary>
''' The licence check that runs on the OnBoard worker at start. Licensed means that the licence
''' file in the data folder holds this machine's key; a missing file is created empty, which starts
''' the trial.
''' </summary>
Public Class LegacyIP

    ''' <summary>
    ''' The licence file, in the data folder that OnBoard_DoWork creates.
    ''' </summary>
    Public Shared ReadOnly Property LicenceFile As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "galriNor", "MT940License.lic")
        End Get
    End Property

    ''' <summary>
    ''' This machine's key: PKFunction of the machine's fingerprint under the program's own name.
    ''' Throws when the fingerprint can't be read.
    ''' </summary>
    Public Shared Function MachineKey() As String
        Return privaTo.PKFunction(My.Application.Info.AssemblyName, privaTo.PKStartV2())
    End Function

    ''' <summary>
    ''' Reports True through worker.ReportProgress when this machine is licensed, else False.
    ''' </summary>
    Public Sub StartVal(worker As BackgroundWorker, e As DoWorkEventArgs)
        If Not File.Exists(LicenceFile) Then
            File.WriteAllText(LicenceFile, String.Empty)
        End If
        If String.IsNullOrEmpty(My.Settings.prodStrap) Then
            My.Settings.prodStrap = CStr(Date.Today.ToOADate)
            My.Settings.Save()
        End If

        Dim licensed As Boolean = False
        Dim stored As String = File.ReadAllText(LicenceFile).Trim
        Try
            licensed = stored.Length > 0 AndAlso stored.Equals(MachineKey())
        Catch ex As Exception
            ' A fingerprint that can't be read means not licensed.
            licensed = False
        End Try
        worker.ReportProgress(100, licensed)
    End Sub
End Class
