Module ProgressDialog2

    Private lastValue As Integer = 0

    Friend Sub ShowProgressDialog(ByVal status As String, ByVal showProgress As Boolean, ByVal allowCancel As Boolean)
        ' The cancel flag is reset first, so a request left from an earlier dialog cannot end the
        ' new task.
        My.Forms.ProgressForm.CancelRequested = False
        My.Forms.ProgressForm.ButtonCancel.Enabled = True
        My.Forms.ProgressForm.LabelStatus.Text = status
        My.Forms.ProgressForm.ProgressBarMain.Visible = showProgress
        My.Forms.ProgressForm.LabelPercent.Visible = showProgress
        My.Forms.ProgressForm.Owner = My.Forms.MainForm
        ' The loop can disable ProgressForm too, so it is re-enabled afterwards to keep Cancel
        ' usable.
        For Each openForm As Form In Application.OpenForms
            openForm.Enabled = False
        Next
        Dim centerX As Integer = My.Forms.MainForm.Left + My.Forms.MainForm.Width \ 2
        Dim centerY As Integer = My.Forms.MainForm.Top + My.Forms.MainForm.Height \ 2
        My.Forms.ProgressForm.Enabled = True
        My.Forms.ProgressForm.ButtonCancel.Enabled = allowCancel
        My.Forms.ProgressForm.Show()
        ' The dialog is centred over MainForm once it has been shown.
        My.Forms.ProgressForm.Left = centerX - My.Forms.ProgressForm.Width \ 2
        My.Forms.ProgressForm.Top = centerY - My.Forms.ProgressForm.Height \ 2
        Utilities.PumpEvents()
    End Sub

    Friend Sub HideProgressDialog()
        My.Forms.ProgressForm.Hide()
        ' Resetting the flag and re-enabling every form undoes ShowProgressDialog.
        My.Forms.ProgressForm.CancelRequested = False
        For Each openForm As Form In Application.OpenForms
            openForm.Enabled = True
        Next
        My.Forms.MainForm.BringToFront()
    End Sub

    Friend Sub SetProgressFraction(ByVal fraction As Double)
        If fraction < 0 Then
            fraction = 0
        End If
        If fraction > 1 Then
            fraction = 1
        End If
        ' The fraction is clamped to [0, 1]. The bar is only redrawn when its integer value
        ' changes, but events are always pumped so Cancel clicks are seen.
        Dim value As Integer = CInt(My.Forms.ProgressForm.ProgressBarMain.Maximum * fraction)
        If value <> lastValue Then
            My.Forms.ProgressForm.ProgressBarMain.Value = value
            lastValue = value
            My.Forms.ProgressForm.LabelPercent.Text = (fraction * 100).ToString(ResourceStringReader.GetResourceString(-2003451123)) & ResourceStringReader.GetResourceString(-2003451358)
        End If
        Utilities.PumpEvents()
    End Sub

    Friend Sub SetStatusAndProgress(ByVal status As String, ByVal fraction As Double)
        My.Forms.ProgressForm.LabelStatus.Text = status
        ' Any fraction at or below -0.5, such as the -1 that DetermineReadAheadSize passes,
        ' changes only the status text.
        If fraction > -0.5 Then
            If fraction < 0 Then
                fraction = 0
            End If
            If fraction > 1 Then
                fraction = 1
            End If
            My.Forms.ProgressForm.ProgressBarMain.Value = CInt(My.Forms.ProgressForm.ProgressBarMain.Maximum * fraction)
            lastValue = My.Forms.ProgressForm.ProgressBarMain.Value
        End If
        Utilities.PumpEvents()
    End Sub

    Friend Function IsCancelRequested() As Boolean
        Return My.Forms.ProgressForm.CancelRequested
    End Function

End Module
