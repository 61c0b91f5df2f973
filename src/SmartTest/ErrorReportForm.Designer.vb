<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ErrorReportForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.ErrorMessageBox = New System.Windows.Forms.RichTextBox()
        Me.ErrorIcon = New System.Windows.Forms.PictureBox()
        Me.SendReportCheckBox = New System.Windows.Forms.CheckBox()
        Me.AskEmailLabel = New System.Windows.Forms.Label()
        Me.UserEmailTextBox = New System.Windows.Forms.TextBox()
        CType(Me.ErrorIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'OkButton
        '
        Me.OkButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OkButton.Location = New System.Drawing.Point(344, 162)
        Me.OkButton.Name = "btnOk"
        Me.OkButton.Size = New System.Drawing.Size(75, 24)
        Me.OkButton.TabIndex = 0
        Me.OkButton.Text = "OK"
        '
        'ErrorMessageBox
        '
        Me.ErrorMessageBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ErrorMessageBox.BackColor = System.Drawing.SystemColors.Control
        Me.ErrorMessageBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ErrorMessageBox.CausesValidation = False
        Me.ErrorMessageBox.Location = New System.Drawing.Point(71, 12)
        Me.ErrorMessageBox.Name = "txtErorrMessage"
        Me.ErrorMessageBox.ReadOnly = True
        Me.ErrorMessageBox.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.ErrorMessageBox.Size = New System.Drawing.Size(348, 66)
        Me.ErrorMessageBox.TabIndex = 4
        Me.ErrorMessageBox.Text = ""
        '
        'ErrorIcon
        '
        Me.ErrorIcon.Location = New System.Drawing.Point(12, 12)
        Me.ErrorIcon.Name = "picErrorIcon"
        Me.ErrorIcon.Size = New System.Drawing.Size(50, 46)
        Me.ErrorIcon.TabIndex = 2
        Me.ErrorIcon.TabStop = False
        '
        'SendReportCheckBox
        '
        Me.SendReportCheckBox.AutoSize = True
        Me.SendReportCheckBox.Checked = True
        Me.SendReportCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.SendReportCheckBox.Location = New System.Drawing.Point(12, 84)
        Me.SendReportCheckBox.Name = "chkSendReport"
        Me.SendReportCheckBox.Size = New System.Drawing.Size(283, 17)
        Me.SendReportCheckBox.TabIndex = 5
        Me.SendReportCheckBox.Text = "Yes, send SmartTest a report about this error."
        Me.SendReportCheckBox.UseVisualStyleBackColor = True
        Me.SendReportCheckBox.Visible = False
        '
        'AskEmailLabel
        '
        Me.AskEmailLabel.AutoSize = True
        Me.AskEmailLabel.Location = New System.Drawing.Point(37, 114)
        Me.AskEmailLabel.Name = "lblAskUserEmailText"
        Me.AskEmailLabel.Size = New System.Drawing.Size(93, 13)
        Me.AskEmailLabel.TabIndex = 6
        Me.AskEmailLabel.Text = "You can leave the "
        Me.AskEmailLabel.Visible = False
        '
        'UserEmailTextBox
        '
        Me.UserEmailTextBox.Location = New System.Drawing.Point(40, 144)
        Me.UserEmailTextBox.Name = "txtUserEmail"
        Me.UserEmailTextBox.Size = New System.Drawing.Size(159, 20)
        Me.UserEmailTextBox.TabIndex = 7
        Me.UserEmailTextBox.Text = "You can leave the blank or fill in your E-Mail."
        Me.UserEmailTextBox.Visible = False
        '
        'ErrorReportForm
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(434, 198)
        Me.Controls.Add(Me.UserEmailTextBox)
        Me.Controls.Add(Me.AskEmailLabel)
        Me.Controls.Add(Me.SendReportCheckBox)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.ErrorMessageBox)
        Me.Controls.Add(Me.ErrorIcon)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmErrorDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "My Error"
        CType(Me.ErrorIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents ErrorMessageBox As System.Windows.Forms.RichTextBox
    Friend WithEvents ErrorIcon As System.Windows.Forms.PictureBox
    Friend WithEvents SendReportCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AskEmailLabel As System.Windows.Forms.Label
    Friend WithEvents UserEmailTextBox As System.Windows.Forms.TextBox
End Class
