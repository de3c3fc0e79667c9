Imports System.IO

''' <summary>
''' The licence dialog (F6): shows this machine's fingerprint and takes a key. A key that matches
''' this machine's is written to the licence file and takes effect at the next start.
''' </summary>
Public Class Validation

    Private Sub Validation_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.KeyBox.Text = String.Empty
        Me.MessageLabel.Text = String.Empty
        Try
            Me.FingerprintBox.Text = privaTo.PKStartV2()
        Catch ex As Exception
            Me.FingerprintBox.Text = $"The fingerprint of this machine can't be read: {ex.Message}"
        End Try
    End Sub

    Private Sub ValidateButton_Click(sender As Object, e As EventArgs) Handles ValidateButton.Click
        Dim key As String = Me.KeyBox.Text.Trim
        Dim valid As Boolean = False
        Try
            valid = key.Length > 0 AndAlso key.Equals(LegacyIP.MachineKey())
        Catch ex As Exception
            valid = False
        End Try
        If Not valid Then
            Me.MessageLabel.ForeColor = Color.Red
            Me.MessageLabel.Text = If(key.Length = 0, "Please enter a licence key.", "The licence key is not valid for this machine.")
            Exit Sub
        End If
        Try
            File.WriteAllText(LegacyIP.LicenceFile, key)
            Me.MessageLabel.ForeColor = Color.Black
            Me.MessageLabel.Text = "Licence saved. It takes effect at the next start."
        Catch ex As IOException
            Me.MessageLabel.Text = $"ERR: {ex.Message}"
        Catch ex As UnauthorizedAccessException
            Me.MessageLabel.Text = $"ERR: {ex.Message}"
        End Try
    End Sub
End Class
