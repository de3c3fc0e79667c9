<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Validation
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.FingerprintLabel = New System.Windows.Forms.Label()
        Me.FingerprintBox = New System.Windows.Forms.TextBox()
        Me.KeyLabel = New System.Windows.Forms.Label()
        Me.KeyBox = New System.Windows.Forms.TextBox()
        Me.ValidateButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.MessageLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'FingerprintLabel
        '
        Me.FingerprintLabel.Location = New System.Drawing.Point(12, 12)
        Me.FingerprintLabel.Name = "FingerprintLabel"
        Me.FingerprintLabel.Size = New System.Drawing.Size(460, 20)
        Me.FingerprintLabel.TabIndex = 0
        Me.FingerprintLabel.Text = "Machine fingerprint:"
        '
        'FingerprintBox
        '
        Me.FingerprintBox.Location = New System.Drawing.Point(12, 35)
        Me.FingerprintBox.Name = "FingerprintBox"
        Me.FingerprintBox.ReadOnly = True
        Me.FingerprintBox.Size = New System.Drawing.Size(460, 20)
        Me.FingerprintBox.TabIndex = 1
        '
        'KeyLabel
        '
        Me.KeyLabel.Location = New System.Drawing.Point(12, 65)
        Me.KeyLabel.Name = "KeyLabel"
        Me.KeyLabel.Size = New System.Drawing.Size(460, 20)
        Me.KeyLabel.TabIndex = 2
        Me.KeyLabel.Text = "Licence key:"
        '
        'KeyBox
        '
        Me.KeyBox.Location = New System.Drawing.Point(12, 88)
        Me.KeyBox.Name = "KeyBox"
        Me.KeyBox.Size = New System.Drawing.Size(460, 20)
        Me.KeyBox.TabIndex = 3
        '
        'ValidateButton
        '
        Me.ValidateButton.Location = New System.Drawing.Point(316, 150)
        Me.ValidateButton.Name = "ValidateButton"
        Me.ValidateButton.Size = New System.Drawing.Size(75, 25)
        Me.ValidateButton.TabIndex = 4
        Me.ValidateButton.Text = "Validate"
        Me.ValidateButton.UseVisualStyleBackColor = True
        '
        'CloseButton
        '
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Location = New System.Drawing.Point(397, 150)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(75, 25)
        Me.CloseButton.TabIndex = 5
        Me.CloseButton.Text = "Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'MessageLabel
        '
        Me.MessageLabel.Location = New System.Drawing.Point(12, 118)
        Me.MessageLabel.Name = "MessageLabel"
        Me.MessageLabel.Size = New System.Drawing.Size(460, 25)
        Me.MessageLabel.TabIndex = 6
        '
        'Validation
        '
        Me.AcceptButton = Me.ValidateButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CloseButton
        Me.ClientSize = New System.Drawing.Size(484, 187)
        Me.Controls.Add(Me.MessageLabel)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.ValidateButton)
        Me.Controls.Add(Me.KeyBox)
        Me.Controls.Add(Me.KeyLabel)
        Me.Controls.Add(Me.FingerprintBox)
        Me.Controls.Add(Me.FingerprintLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Validation"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Licence validation"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents FingerprintLabel As Label
    Friend WithEvents FingerprintBox As TextBox
    Friend WithEvents KeyLabel As Label
    Friend WithEvents KeyBox As TextBox
    Friend WithEvents ValidateButton As Button
    Friend WithEvents CloseButton As Button
    Friend WithEvents MessageLabel As Label
End Class
