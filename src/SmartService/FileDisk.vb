''' <summary>
''' Exposes a file as a sector source for DiskBase. The constructor rejects files whose lowercased
''' extension matches a resource string and opens the path with CreateFileW, throwing if the handle
''' comes back as UInteger.MaxValue. It then sets Path to a resource prefix plus the file path, so
''' GetName and IsSameDisk can tell files apart. Finally it calls DetectSize, which takes
''' SectorCount from the file size. The list view shows the path and the size in 512-byte sectors,
''' and fixed status, media type, image index and format values mark the entry as a file.
''' </summary>
Friend NotInheritable Class FileDisk
    Inherits DiskBase

    Private openedPath As String = String.Empty

    Public Sub New(ByVal fileName As String)
        openedPath = fileName
        Dim info As New System.IO.FileInfo(fileName)
        If info.Extension.ToLower() = ResourceStringReader.GetResourceString(-2003451894) Then
            Throw New Exception(ResourceStringReader.GetResourceString(-2003451649))
        End If
        Handle = NativeMethods.CreateFileW(GetOpenedPath(), &H80000000, 3, IntPtr.Zero, 3, &H20000000, IntPtr.Zero)
        If Handle = UInteger.MaxValue Then
            Throw New Exception(ResourceStringReader.GetResourceString(-2003451524) & GetOpenedPath())
        End If
        Path = ResourceStringReader.GetResourceString(-2003451553) & GetOpenedPath()
        DetectSize()
    End Sub

    Friend Function GetOpenedPath() As String
        Return openedPath
    End Function

    Friend Overrides Function GetFilePath() As String
            Return openedPath
    End Function

    Friend Overrides Function GetStatus() As DiskStatus
            Return DiskStatus.File
    End Function

    Friend Overrides Function GetMediaType() As DiskMediaType
            Return DiskMediaType.Unknown
    End Function

    Friend Overrides Function GetImageIndex() As Integer
            Return 3
    End Function

    Friend Overrides Sub AddToListView(ByVal item As ListViewItem, ByVal view As ListView)
        item.Text = GetOpenedPath()
        item.SubItems.Add(BinaryHelpers.FormatByteSize(GetSectorCount() * 512))
        MyBase.AddToListView(item, view)
    End Sub

    Friend Overrides Function GetDiskFormat() As DiskFormat
            Return DiskFormat.Unknown
    End Function

End Class
