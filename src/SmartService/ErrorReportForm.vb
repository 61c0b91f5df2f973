''' <summary>
''' Shows a crash dialog whose body text, title, checkbox caption and label caption come from
''' CrashReporter, and sizes the form by whether consent and silent mode are required. On closing,
''' the send-report checkbox becomes the DialogResult the caller reads: OK when checked, No
''' otherwise. A typed email is passed on as the custom message only when the box is checked.
''' </summary>
Friend Class ErrorReportForm

    ''' <summary>
    ''' Set on the email box's first focus so its initial text is cleared only once and later input
    ''' survives refocusing.
    ''' </summary>
    Dim textBoxClicked As Boolean

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        Me.Close()
    End Sub

    Private Sub ErrorReportForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If chkSendReport.Checked = True Then
            Me.DialogResult = DialogResult.OK '- tells the calling code the send report is checked   
            ' Skips an empty box and the placeholder prompt, so neither is stored as the custom
            ' message.
            If (txtUserEmail.Text <> String.Empty And txtUserEmail.Text <> "Your email address here...") Then
                CrashReporter.SetCustomMessage(txtUserEmail.Text)
            End If
        Else
            Me.DialogResult = DialogResult.No
        End If

    End Sub

    ''' <summary>
    ''' Initialize the form
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ErrorReportForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        picErrorIcon.Image = Drawing.SystemIcons.Error.ToBitmap

        txtErorrMessage.Text = CrashReporter.GetUserComments
        Me.Text = CrashReporter.GetEmailSubject
        ' Worked example: 140 base, plus 30 with consent, plus 70 in silent mode gives 240,
        ' putting the button at 170.
        Me.Height = 140

        If CrashReporter.GetRequireConsent Then

            chkSendReport.Text = CrashReporter.GetSupportEmail
            chkSendReport.Visible = True
            Me.Height += 30

            If CrashReporter.GetSilentMode Then
                Me.Height += 70
                lblAskUserEmailText.Text = CrashReporter.GetProductName
                lblAskUserEmailText.Visible = True
                txtUserEmail.Visible = True
            End If
        End If

        'dont forget to move the botton block
        btnOk.Top = (Me.Height - 70)

    End Sub

    Private Sub txtUserEmail_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtUserEmail.GotFocus
        If textBoxClicked = False Then
            txtUserEmail.Text = String.Empty
            textBoxClicked = True
        End If
    End Sub

    Private Sub chkSendReport_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkSendReport.CheckedChanged
        If chkSendReport.Checked = False Then
            txtUserEmail.Enabled = False
            lblAskUserEmailText.Enabled = False
        Else
            txtUserEmail.Enabled = True
            lblAskUserEmailText.Enabled = True
        End If
    End Sub
End Class
