''' <summary>
''' Drives the shared ProgressDialog form as a blocking progress window. ShowProgressDialog resets
''' the cancel flag, disables every open form, re-enables the dialog, shows it centred over FormMain
''' and pumps events. HideProgressDialog hides it, clears the cancel flag and re-enables every open
''' form, so the two calls belong in pairs, as DetermineReadAheadSize does with Try/Finally. In
''' between, SetProgressFraction and SetStatusAndProgress clamp a fraction to 0–1 and scale it to
''' the bar's Maximum; SetStatusAndProgress leaves the bar alone for -0.5 or less. Callers poll
''' IsCancelRequested.
''' </summary>
Module ProgressDialogHelpers

    Private lastValue As Integer = 0

    Friend Sub ShowProgressDialog(ByVal status As String, ByVal showProgress As Boolean, ByVal allowCancel As Boolean)
        My.Forms.ProgressDialog._isCancelled = False
        My.Forms.ProgressDialog.ButtonCancel.Enabled = True
        My.Forms.ProgressDialog.LabelMessage.Text = status
        My.Forms.ProgressDialog.ProgressBar1.Visible = showProgress
        My.Forms.ProgressDialog.LabelProgress.Visible = showProgress
        My.Forms.ProgressDialog.Owner = SmartTest.My.Forms.FormMain
        ' The loop can disable ProgressDialog too, so it is re-enabled afterwards to keep Cancel
        ' usable.
        For Each openForm As Form In Application.OpenForms
            openForm.Enabled = False
        Next
        Dim centerX As Integer = SmartTest.My.Forms.FormMain.Left + SmartTest.My.Forms.FormMain.Width \ 2
        Dim centerY As Integer = SmartTest.My.Forms.FormMain.Top + SmartTest.My.Forms.FormMain.Height \ 2
        My.Forms.ProgressDialog.Enabled = True
        My.Forms.ProgressDialog.ButtonCancel.Enabled = allowCancel
        My.Forms.ProgressDialog.Show()
        ' The dialog is centred over FormMain once it has been shown.
        My.Forms.ProgressDialog.Left = centerX - My.Forms.ProgressDialog.Width \ 2
        My.Forms.ProgressDialog.Top = centerY - My.Forms.ProgressDialog.Height \ 2
        Utilities.PumpEvents()
    End Sub

    Friend Sub HideProgressDialog()
        My.Forms.ProgressDialog.Hide()
        My.Forms.ProgressDialog._isCancelled = False
        For Each openForm As Form In Application.OpenForms
            openForm.Enabled = True
        Next
        SmartTest.My.Forms.FormMain.BringToFront()
    End Sub

    Friend Sub SetProgressFraction(ByVal fraction As Double)
        If fraction < 0 Then
            fraction = 0
        End If
        If fraction > 1 Then
            fraction = 1
        End If
        Dim value As Integer = CInt(My.Forms.ProgressDialog.ProgressBar1.Maximum * fraction)
        If value <> lastValue Then
            My.Forms.ProgressDialog.ProgressBar1.Value = value
            lastValue = value
            My.Forms.ProgressDialog.LabelProgress.Text = (fraction * 100).ToString(ResourceStringReader.GetResourceString(-2003451123)) & ResourceStringReader.GetResourceString(-2003451358)
        End If
        Utilities.PumpEvents()
    End Sub

    Friend Sub SetStatusAndProgress(ByVal status As String, ByVal fraction As Double)
        My.Forms.ProgressDialog.LabelMessage.Text = status
        If fraction > -0.5 Then
            If fraction < 0 Then
                fraction = 0
            End If
            If fraction > 1 Then
                fraction = 1
            End If
            My.Forms.ProgressDialog.ProgressBar1.Value = CInt(My.Forms.ProgressDialog.ProgressBar1.Maximum * fraction)
            lastValue = My.Forms.ProgressDialog.ProgressBar1.Value
        End If
        Utilities.PumpEvents()
    End Sub

    Friend Function IsCancelRequested() As Boolean
        Return My.Forms.ProgressDialog._isCancelled
    End Function

End Module
