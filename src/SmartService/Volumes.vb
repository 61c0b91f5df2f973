' Represents a volume as a disk that can be listed and checked alongside physical disks. The
' constructor opens the volume by name, rejects two drive types, asks the system for the physical
' extents behind it and stores them in Stream as a sequence of sector ranges, each backed by a
' PhysicalDisk. It then reads label, file system name and serial number to build display and
' identity strings. Status, list image and media type are all derived later from those extents, so
' they depend on Stream having been filled.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

Friend Module Volumes

    Public Class VolumeDisk
        Inherits DiskAccess.DiskBase

        Friend VolumeLabel As String = String.Empty
        Friend FileSystemName As String = String.Empty

        Private mPartitionName As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal PartitionName As String)
            mPartitionName = PartitionName
            ' open partition
            Logger.Message(ResourceStringReader.GetResourceString(-2003437867) + FilePath())

            Dim rootPath As String = FilePath() + ResourceStringReader.GetResourceString(-2003437887)
            Dim driveType As Integer = NativeMethods.GetDriveTypeA(rootPath)
            ' Drive types 4 and 5 from GetDriveTypeA are refused before any handle is opened.
            If driveType = 4 Then
                Throw New Exception(ResourceStringReader.GetResourceString(-2003437896))
            ElseIf driveType = 5 Then
                Throw New Exception(ResourceStringReader.GetResourceString(-2003437915))
            End If
            Handle = NativeMethods.CreateFileW(ResourceStringReader.GetResourceString(-2003450555) + FilePath() + ResourceStringReader.GetResourceString(-2003449089), Int32.MinValue, 3, IntPtr.Zero, 3, &H20000000, IntPtr.Zero)
            ' A result equal to UInteger.MaxValue is treated as a failed open and raises an
            ' exception naming the path.
            If Handle = UInteger.MaxValue Then
                Throw New Exception(ResourceStringReader.GetResourceString(-2003437927) + FilePath() + ResourceStringReader.GetResourceString(-2003449089))
            End If
            DetectSize()
            ' Model starts as the name with its suffix; the volume information step below may
            ' replace it with the label form and then appends the file system name.
            GetInfo().Model = FilePath() + ResourceStringReader.GetResourceString(-2003449089)
            Logger.Message(ResourceStringReader.GetResourceString(-2003437700) + CStr(Handle))

            ' The reply is read as a 32-bit extent count at offset 0 followed by 24-byte records
            ' from offset 8, each with a disk number at +0, a starting byte offset at +8 and a
            ' byte length at +16. Record 1 is read at offsets 32, 40 and 48, and a start of
            ' 1048576 bytes becomes sector 2048. The 20484-byte buffer fits 853 records.
            Dim pBuffer As IntPtr = AllocHGlobal(20484)
            Dim LengthReturned As Integer
            Try
                LengthReturned = 0
                ' If the query fails nothing is logged or thrown and Stream is not assigned here;
                ' the buffer is freed either way.
                If NativeMethods.DeviceIoControl(Handle, 5636096, IntPtr.Zero, 0, pBuffer, 20484, LengthReturned, IntPtr.Zero) Then
                    Logger.Message(ResourceStringReader.GetResourceString(-2003450666))
                    Dim numberOfExtents As Integer = ReadInt32(pBuffer, 0)
                    Logger.Message(ResourceStringReader.GetResourceString(-2003450716) + CStr(numberOfExtents))
                    Stream = New SchemeLoader.SequenceNode()
                    For Idx As Integer = 0 To numberOfExtents - 1
                        Dim diskNumber As Integer = ReadInt32(pBuffer, 24 * Idx + 8)
                        Dim startingOffsetSectors As Long = ReadInt64(pBuffer, 24 * Idx + 8 + 8) \ 512
                        Dim LengthSectors As Long = ReadInt64(pBuffer, 24 * Idx + 8 + 8 + 8) \ 512
                        ' Every extent gets its own PhysicalDisk built from the disk number text,
                        ' even when several extents share a disk.
                        Dim Disk As New SmartNative.PhysicalDisk(CStr(diskNumber))
                        Stream.AddChild(New SchemeLoader.LeafNode(startingOffsetSectors, LengthSectors, Disk))
                        Logger.Message(ResourceStringReader.GetResourceString(-2003450502) + CStr(diskNumber) + ResourceStringReader.GetResourceString(-2003450859) + CStr(startingOffsetSectors) + ResourceStringReader.GetResourceString(-2003450859) + CStr(LengthSectors))
                    Next
                End If
            Finally
                FreeHGlobal(pBuffer)
            End Try

            Dim pwVolName As IntPtr = AllocHGlobal(512)
            Dim pwFileSystemName As IntPtr = AllocHGlobal(512)
            Dim pdwVolumeSerialNumber As UInt32 = 0
            Try
                Dim MaxComponentLength As UInt32 = 0
                Dim FileSystemFlags As UInt32 = 0
                If NativeMethods.GetVolumeInformationW(FilePath() + ResourceStringReader.GetResourceString(-2003437887), pwVolName, 256UI, pdwVolumeSerialNumber, MaxComponentLength, FileSystemFlags, pwFileSystemName, 256UI) Then
                    Logger.Message(ResourceStringReader.GetResourceString(-2003437710))
                    VolumeLabel = Marshal.PtrToStringAuto(pwVolName).Trim()
                    FileSystemName = Marshal.PtrToStringAuto(pwFileSystemName).Trim()
                    ' FileSystemName always ends up non-empty, whether the call fails or returns a
                    ' blank file system name.
                    If FileSystemName = String.Empty Then FileSystemName = ResourceStringReader.GetResourceString(-2003437752)
                    Logger.Message(ResourceStringReader.GetResourceString(-2003437758) + VolumeLabel + ResourceStringReader.GetResourceString(-2003450859) + FileSystemName)
                    ' Path joins serial number, name and file system name with no separator, so
                    ' serial 1234, name X and file system Y give 1234XY.
                    Path = pdwVolumeSerialNumber.ToString() + FilePath() + FileSystemName
                    If VolumeLabel <> String.Empty Then
                        ' With a label, Model is rebuilt as label plus the name between resource
                        ' strings, dropping the earlier text; without one the earlier text stays.
                        GetInfo().Model = VolumeLabel + ResourceStringReader.GetResourceString(-2003448210) + FilePath() + ResourceStringReader.GetResourceString(-2003437800)
                    End If
                    GetInfo().Model += ResourceStringReader.GetResourceString(-2003445998) + FileSystemName + ResourceStringReader.GetResourceString(-2003437805)
                    GetInfo().SerialNumber = pdwVolumeSerialNumber.ToString(ResourceStringReader.GetResourceString(-2003437813))
                Else
                    FileSystemName = ResourceStringReader.GetResourceString(-2003437752)
                End If
            Catch ex As Exception
                ' An exception while reading the strings is only logged; the object is still
                ' constructed with whatever fields were set so far.
                Logger.LogException(ex)
            Finally
                FreeHGlobal(pwVolName)
                FreeHGlobal(pwFileSystemName)
            End Try
        End Sub

        Friend Overrides Function GetFilePath() As String
            Return ResourceStringReader.GetResourceString(-2003450555) + mPartitionName + ResourceStringReader.GetResourceString(-2003449089)
        End Function

        Friend Function FilePath() As String
            Return mPartitionName
        End Function

        Friend Overrides Sub AddToListView(ByVal item As ListViewItem, ByVal listView As ListView)
            ' The title is the label followed by the name in separator and closing resources,
            ' trimmed; with an empty name only the label is used, and with both empty a fallback
            ' text. Details give sector count times 512 as a byte size, the file system name and
            ' any media type name.
            Dim title As String = VolumeLabel
            If FilePath() <> String.Empty Then
                title = title + ResourceStringReader.GetResourceString(-2003448210) + FilePath() + ResourceStringReader.GetResourceString(-2003437800)
            End If
            title = title.Trim()
            If title = String.Empty Then
                title = ResourceStringReader.GetResourceString(-2003437822)
            End If
            Dim details As String = BinaryHelpers.FormatByteSize(GetSectorCount() * 512L) + ResourceStringReader.GetResourceString(-2003450811) + FileSystemName
            If GetMediaTypeName() <> String.Empty Then
                details = details + ResourceStringReader.GetResourceString(-2003450625) + GetMediaTypeName() + ResourceStringReader.GetResourceString(-2003450634)
            End If
            item.Text = title
            item.SubItems.Add(details)
            item.ToolTipText = String.Empty
            MyBase.AddToListView(item, listView)
        End Sub

        Protected Overrides Sub Release(ByVal disposing As Boolean)
            MyBase.Release(disposing)
        End Sub

#Region "Data Source Status"
        Friend Overrides Function GetStatus() As DiskAccess.DiskStatus
            ' Returns the worst status across the extents: a leaf with no source or with
            ' TotalError returns TotalError at once, any MildError lowers the result to MildError,
            ' and no extents at all give Success. A source's GetStatus may be called twice per
            ' pass.
            Dim Status As DiskAccess.DiskStatus = DiskAccess.DiskStatus.Success

            Dim mTracked As New List(Of SchemeLoader.LeafNode)()
            Stream.GatherLeaves(mTracked)

            For Each TrackRange As SchemeLoader.LeafNode In mTracked
                If TrackRange._source Is Nothing Then
                    Return DiskAccess.DiskStatus.TotalError
                End If
                If TrackRange._source.GetStatus() = DiskAccess.DiskStatus.TotalError Then
                    Return DiskAccess.DiskStatus.TotalError
                ElseIf TrackRange._source.GetStatus() = DiskAccess.DiskStatus.MildError Then
                    Status = DiskAccess.DiskStatus.MildError
                End If
            Next
            Return Status
        End Function
#End Region

#Region "Layout Properties"
        Friend Overrides Function GetImageIndex() As Integer
            ' 0 is the default image and 2 marks a known media type; more than one extent
            ' overrides either with 1, and TotalError adds 4, so a two-extent volume with a
            ' failing disk gets 5. Possible results are 0, 1, 2, 4, 5 and 6.
            Dim mType As Integer = 0
            If GetMediaTypeName() <> String.Empty Then
                mType = 2
            End If
            Dim mTracked As New List(Of SchemeLoader.LeafNode)()
            Stream.GatherLeaves(mTracked)
            If mTracked.Count > 1 Then
                mType = 1
            End If
            If GetStatus() = DiskAccess.DiskStatus.TotalError Then
                mType = mType + 4
            End If
            Return mType
        End Function

        Friend Overrides Function GetDiskFormat() As DiskAccess.DiskFormat
            If GetMediaTypeName() = String.Empty Then
                Return DiskAccess.DiskFormat.Device
            End If
            Return DiskAccess.DiskFormat.Volume
        End Function

        Friend Overrides Function GetMediaType() As DiskAccess.DiskBase.DiskMediaType
            Dim mTracked As New List(Of SchemeLoader.LeafNode)()
            Stream.GatherLeaves(mTracked)

            ' The first extent whose source names a media type decides; extents without a source
            ' are skipped, and Unknown is returned when none qualify.
            For Each TrackRange As SchemeLoader.LeafNode In mTracked
                If TrackRange._source IsNot Nothing AndAlso TrackRange._source.GetMediaTypeName() <> String.Empty Then
                    Return TrackRange._source.GetMediaType()
                End If
            Next
            Return DiskAccess.DiskBase.DiskMediaType.Unknown
        End Function
#End Region

    End Class


#Region "structures"
    ''' <summary>
    ''' Explicit offsets place the fields back to back without padding: Flags in bytes 0-3, Offset
    ''' in 4-11 and Size in 12-19, 20 bytes in all.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class RawRecord
        <FieldOffset(0)>
        Friend Flags As UInt32
        <FieldOffset(4)>
        Friend Offset As Long
        <FieldOffset(12)>
        Friend Size As Long
    End Class
#End Region

End Module
