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
    Me.btnOk = New System.Windows.Forms.Button
    Me.txtErorrMessage = New System.Windows.Forms.RichTextBox
    Me.picErrorIcon = New System.Windows.Forms.PictureBox
    Me.chkSendReport = New System.Windows.Forms.CheckBox
    Me.lblAskUserEmailText = New System.Windows.Forms.Label
    Me.txtUserEmail = New System.Windows.Forms.TextBox
    CType(Me.picErrorIcon, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'btnOk
    '
    Me.btnOk.Anchor = System.Windows.Forms.AnchorStyles.None
    Me.btnOk.Location = New System.Drawing.Point(344, 162)
    Me.btnOk.Name = "btnOk"
    Me.btnOk.Size = New System.Drawing.Size(75, 24)
    Me.btnOk.TabIndex = 0
    Me.btnOk.Text = "Ok"
    '
    'txtErorrMessage
    '
    Me.txtErorrMessage.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtErorrMessage.BackColor = System.Drawing.SystemColors.Control
    Me.txtErorrMessage.BorderStyle = System.Windows.Forms.BorderStyle.None
    Me.txtErorrMessage.CausesValidation = False
    Me.txtErorrMessage.Location = New System.Drawing.Point(71, 12)
    Me.txtErorrMessage.Name = "txtErorrMessage"
    Me.txtErorrMessage.ReadOnly = True
    Me.txtErorrMessage.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
    Me.txtErorrMessage.Size = New System.Drawing.Size(348, 66)
    Me.txtErorrMessage.TabIndex = 4
    Me.txtErorrMessage.Text = ""
    '
    'picErrorIcon
    '
    Me.picErrorIcon.Location = New System.Drawing.Point(12, 12)
    Me.picErrorIcon.Name = "picErrorIcon"
    Me.picErrorIcon.Size = New System.Drawing.Size(50, 46)
    Me.picErrorIcon.TabIndex = 2
    Me.picErrorIcon.TabStop = False
    '
    'chkSendReport
    '
    Me.chkSendReport.AutoSize = True
    Me.chkSendReport.Checked = True
    Me.chkSendReport.CheckState = System.Windows.Forms.CheckState.Checked
    Me.chkSendReport.Location = New System.Drawing.Point(12, 84)
    Me.chkSendReport.Name = "chkSendReport"
    Me.chkSendReport.Size = New System.Drawing.Size(283, 17)
    Me.chkSendReport.TabIndex = 5
    Me.chkSendReport.Text = "My overall experience with the program has been good."
    Me.chkSendReport.UseVisualStyleBackColor = True
    Me.chkSendReport.Visible = False
    '
    'lblAskUserEmailText
    '
    Me.lblAskUserEmailText.AutoSize = True
    Me.lblAskUserEmailText.Location = New System.Drawing.Point(37, 114)
    Me.lblAskUserEmailText.Name = "lblAskUserEmailText"
    Me.lblAskUserEmailText.Size = New System.Drawing.Size(93, 13)
    Me.lblAskUserEmailText.TabIndex = 6
    Me.lblAskUserEmailText.Text = "Your email address:"
    Me.lblAskUserEmailText.Visible = False
    '
    'txtUserEmail
    '
    Me.txtUserEmail.Location = New System.Drawing.Point(40, 144)
    Me.txtUserEmail.Name = "txtUserEmail"
    Me.txtUserEmail.Size = New System.Drawing.Size(159, 20)
    Me.txtUserEmail.TabIndex = 7
    Me.txtUserEmail.Text = "Your email address here..."
    Me.txtUserEmail.Visible = False
    '
    'Form2
    '
    Me.AcceptButton = Me.btnOk
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(434, 198)
    Me.Controls.Add(Me.txtUserEmail)
    Me.Controls.Add(Me.lblAskUserEmailText)
    Me.Controls.Add(Me.chkSendReport)
    Me.Controls.Add(Me.btnOk)
    Me.Controls.Add(Me.txtErorrMessage)
    Me.Controls.Add(Me.picErrorIcon)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "Form2"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Form1"
    CType(Me.picErrorIcon, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents btnOk As System.Windows.Forms.Button
  Friend WithEvents txtErorrMessage As System.Windows.Forms.RichTextBox
  Friend WithEvents picErrorIcon As System.Windows.Forms.PictureBox
  Friend WithEvents chkSendReport As System.Windows.Forms.CheckBox
  Friend WithEvents lblAskUserEmailText As System.Windows.Forms.Label
  Friend WithEvents txtUserEmail As System.Windows.Forms.TextBox
End Class
