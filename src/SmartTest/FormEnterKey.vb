' Takes a license key typed with dashes, turns it into an unsigned 64-bit number, and registers
' it; on success it refreshes the main form's license status and closes, while a parse failure and
' a rejected key show the same message.
Option Explicit On
Option Strict On

Public Class FormEnterKey

    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click
        ' Dashes are removed so the conversion sees only digits, e.g. "1234-5678" becomes
        ' "12345678".
        Dim licKey As String = Me.MaskedTextLicenseKey.Text.Replace("-", String.Empty).Trim
        Dim decimalLicKey As ULong = 0
        Try
            ' CULng throws on empty, non-numeric or out-of-range text; the catch turns any such
            ' failure into the invalid-key message.
            decimalLicKey = CULng(licKey)
        Catch
            MessageBox.Show("Invalid license key.", "License Key", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End Try
        If LicenseManager.Register(decimalLicKey) Then
            My.Forms.FormMain.RefreshLicenseStatus()
            'display the successful messageBox
            MessageBox.Show("Your license has been successfully activated.", "License Activated", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.Close()
        Else
            MessageBox.Show("Invalid license key.", "License Key", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    Private Sub FormEnterKey_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "SmartTest Full Version"
    End Sub

    'open the WebPage using the default browser
    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' The link text has no scheme, so one is prefixed before starting the browser.
        AppHelpers.StartProcessSafely(Me, "http://" & LinkLabel1.Text)
    End Sub
End Class
