Friend NotInheritable Class FileDisk
    Inherits DiskBase

    Private openedPath As String = String.Empty

    Public Sub New(ByVal fileName As String)
        openedPath = fileName
        Dim info As New System.IO.FileInfo(fileName)
        ' Files with this one extension are refused before any handle is opened.
        If info.Extension.ToLower() = ResourceStringReader.GetResourceString(-2003451894) Then
            Throw New Exception(ResourceStringReader.GetResourceString(-2003451649))
        End If
        Handle = NativeMethods.CreateFileW(GetOpenedPath(), &H80000000, 3, IntPtr.Zero, 3, &H20000000, IntPtr.Zero)
        ' CreateFileW returns all bits set on failure, which is UInteger.MaxValue in this
        ' declaration.
        If Handle = UInteger.MaxValue Then
            Throw New Exception(ResourceStringReader.GetResourceString(-2003451524) & GetOpenedPath())
        End If
        Path = ResourceStringReader.GetResourceString(-2003451553) & GetOpenedPath()
        ' DetectSize throws for an empty file, so the object is never built with zero sectors.
        DetectSize()
    End Sub

    Friend Function GetOpenedPath() As String
        Return openedPath
    End Function

    Friend Overrides ReadOnly Property GetFilePath As String
        Get
            Return openedPath
        End Get
    End Property

    Friend Overrides ReadOnly Property GetBusType As DiskBusType
        Get
            Return DiskBusType.File
        End Get
    End Property

    Friend Overrides ReadOnly Property GetMediaType As DiskMediaType
        Get
            Return DiskMediaType.Unknown
        End Get
    End Property

    Friend Overrides ReadOnly Property GetImageIndex As Integer
        Get
            Return 3
        End Get
    End Property

    Friend Overrides Sub AddToListView(ByVal item As ListViewItem, ByVal view As ListView)
        item.Text = GetOpenedPath()
        ' The size column assumes 512 bytes per sector, the same as GetSizeInBytes.
        item.SubItems.Add(Converter.FormatSize(GetSectorCount() * 512))
        MyBase.AddToListView(item, view)
    End Sub

    Friend Overrides ReadOnly Property GetDiskFormat As DiskFormat
        Get
            Return DiskFormat.Unknown
        End Get
    End Property

End Class
