''' <summary>
''' Dialog for a crash report that lets the user agree to send it and optionally add an e-mail. Load
''' takes its texts and flags from CrashReporter and enlarges the form for each optional section.
''' Closing turns the checkbox state into the dialog result and passes any typed e-mail back to
''' CrashReporter.
''' </summary>
Friend NotInheritable Class ErrorReportForm

    Private lUserEmailLost As Boolean

    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Me.Close()
    End Sub

    Private Sub ErrorReportForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' Any close, not only the OK button, sets the result: OK when sending is chosen, No
        ' otherwise.
        If SendReportCheckBox.Checked = True Then
            Me.DialogResult = Windows.Forms.DialogResult.OK

            ' Save email if user wants to submit it.
            If UserEmailTextBox.Text <> String.Empty _
            And UserEmailTextBox.Text <> "You can leave the blank or fill in your E-Mail." Then
                CrashReporter.SetCustomMessage(UserEmailTextBox.Text)
            End If

        Else
            Me.DialogResult = Windows.Forms.DialogResult.No
        End If

    End Sub

    Private Sub ErrorReportForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ErrorIcon.Image = System.Drawing.SystemIcons.Error.ToBitmap
        ErrorMessageBox.Text = CrashReporter.GetUserComments()
        Me.Text = CrashReporter.GetEmailSubject()

        ' Base height 140 grows by 30 for the consent checkbox and by 70 more for the e-mail
        ' fields, giving 240 when both show.
        Me.Height = 140

        If CrashReporter.GetRequireConsent() = True Then
            SendReportCheckBox.Text = CrashReporter.GetSupportEmail()
            SendReportCheckBox.Visible = True
            Me.Height += 30
            If CrashReporter.GetSilentMode() = True Then
                Me.Height += 70
                AskEmailLabel.Text = CrashReporter.GetProductName()
                AskEmailLabel.Visible = True
                UserEmailTextBox.Visible = True
            End If
        End If

        ' Keeps the button 70 above the bottom edge, for example Top 170 on a 240-high form.
        OkButton.Top = Me.Height - 70

    End Sub

    Private Sub UserEmailTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles UserEmailTextBox.GotFocus

        ' Clears the placeholder only on first focus, so later focus keeps what the user typed.
        If lUserEmailLost = False Then
            UserEmailTextBox.Text = String.Empty
            lUserEmailLost = True
        End If

    End Sub

    Private Sub SendReportCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SendReportCheckBox.CheckedChanged
        If SendReportCheckBox.Checked = False Then
            UserEmailTextBox.Enabled = False
            AskEmailLabel.Enabled = False
        Else
            UserEmailTextBox.Enabled = True
            AskEmailLabel.Enabled = True
        End If
    End Sub
End Class
