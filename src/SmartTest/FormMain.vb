Imports System.Runtime.InteropServices

''' <summary>
''' Shows the licence status and the published disk list, and reads the list again on each TimerRead
''' tick.
''' </summary>
Public Class FormMain

    ''' <summary>
    ''' The disks are read once before the timer starts, so the list is filled before the first
    ''' tick.
    ''' </summary>
    Private Sub FormMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ShowLicenseStatus()
        ReadDisks()
        TimerRead.Start()
    End Sub

    ''' <summary>
    ''' Evaluates the licence again, as after a key is registered, and shows it.
    ''' </summary>
    Friend Sub RefreshLicenseStatus()
        ' hq runs first so that the status label and the disk view both reflect the new
        ' evaluation.
        LicenseManager.hq()
        ShowLicenseStatus()
        ShowDisks()
    End Sub

    Private Sub ShowLicenseStatus()
        Dim text As String = String.Empty
        ' The label's current colour is passed in as the starting value, and whatever GetStatus
        ' leaves in it is applied below.
        Dim color As Drawing.Color = LabelStatus.ForeColor
        LicenseManager.GetStatus(text, color)
        LabelStatus.Text = text
        LabelStatus.ForeColor = color
    End Sub

    Private Sub TimerRead_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerRead.Tick
        ReadDisks()
    End Sub

    ''' <summary>
    ''' Reads the list that Launcher.WriteDiskDescriptionList publishes into DiskIpcModule.Disks.
    ''' </summary>
    Private Sub ReadDisks()
        Dim text As String = ReadPublishedText()
        ' Clearing before the add means an unpublished list empties the view instead of keeping
        ' the previous read.
        DiskIpcModule.Disks.Clear()
        If text IsNot Nothing Then DiskIpcModule.Disks.AddRange(New DiskIpcModule.DiskDescriptionList(text).Disks)
        ShowDisks()
    End Sub

    ''' <summary>
    ''' The reading twin of Launcher.WriteDiskDescriptionList: under the disk mutex, a 4-byte length
    ''' in host byte order, then that many bytes of UTF-16 text. Nothing when nothing is published.
    ''' </summary>
    Private Function ReadPublishedText() As String
        Dim mapping As IntPtr = IntPtr.Zero
        Dim view As IntPtr = IntPtr.Zero
        ' The lock is taken outside the Try, so the Finally block releases it only when it was
        ' actually acquired.
        DiskIpcModule.AcquireLock()
        Try
            ' 4 is FILE_MAP_READ.
            mapping = NativeMethods.OpenFileMappingW(4, False, "ipc_textString")
            If mapping = IntPtr.Zero Then Return Nothing
            ' Zero offsets and a zero size map the whole mapping, starting at offset 0.
            view = NativeMethods.MapViewOfFile(mapping, 4UI, 0UI, 0UI, 0UI)
            If view = IntPtr.Zero Then Return Nothing
            ' The prefix counts bytes, not characters: a prefix of 10 gives 10 bytes, which decode
            ' as 5 UTF-16 characters.
            Dim bytes(Marshal.ReadInt32(view) - 1) As Byte
            Marshal.Copy(IntPtr.Add(view, 4), bytes, 0, bytes.Length)
            Return System.Text.Encoding.Unicode.GetString(bytes)
        Catch ex As Exception
            ' Where kernel32 is missing nothing can be published.
            DebugLog.LogException(ex)
            Return Nothing
        Finally
            ' The view is unmapped before its mapping handle is closed, the reverse of the order
            ' in which they were opened.
            If view <> IntPtr.Zero Then NativeMethods.UnmapViewOfFile(view)
            If mapping <> IntPtr.Zero Then NativeMethods.CloseHandle(CUInt(mapping.ToInt64))
            DiskIpcModule.ReleaseLock()
        End Try
    End Function

    Private Sub ShowDisks()
        ListViewDisks.Items.Clear()
        ' Disks keeps the data that was read, but none of it is displayed without a licence.
        If Not LicenseManager.IsAllowed() Then
            LabelData.Text = "No disk data is shown: the license is not valid. Enter a license key."
            Return
        End If
        If DiskIpcModule.Disks.Count = 0 Then
            LabelData.Text = "No disk data is published."
            Return
        End If
        LabelData.Text = DiskIpcModule.Disks.Count & " disk(s)"
        For Each d As DiskIpcModule.DiskDescription In DiskIpcModule.Disks
            ' Each disk gets one bold header row, followed by one row per attribute in ascending
            ' key order from the SortedList.
            Dim diskItem As ListViewItem = ListViewDisks.Items.Add(d.DisplayName & "  Model " & d.Model & "  Serial " & d.Serial & "  Revision " & d.Revision)
            diskItem.Font = New Drawing.Font(ListViewDisks.Font, Drawing.FontStyle.Bold)
            For Each kv As KeyValuePair(Of Byte, Smart.SmartAttribute) In d.Attributes
                Dim isRaw As Boolean
                ' isRaw is passed to GetAttributeValue, and its value afterwards fills the yes/no
                ' column.
                Dim value As Byte = Smart.GetAttributeValue(kv.Key, kv.Value, isRaw)
                ListViewDisks.Items.Add(New ListViewItem(New String() {kv.Key.ToString, kv.Value.CurrentValue.ToString, kv.Value.WorstValue.ToString, kv.Value.Threshold.ToString, kv.Value.RawValue.ToString, value.ToString, IIf(isRaw, "yes", "no").ToString, IIf(kv.Value.IsPreFailure, "yes", "no").ToString}))
            Next
        Next
    End Sub

    Private Sub BtnEnterKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnEnterKey.Click
        ' Using disposes the dialog once its modal ShowDialog call returns.
        Using dialog As New FormEnterKey
            dialog.ShowDialog(Me)
        End Using
    End Sub

End Class
