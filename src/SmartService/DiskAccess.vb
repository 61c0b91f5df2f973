' Reads raw 512-byte sectors through a Win32 handle and caches them. A subclass opens Handle and
' calls DetectSize to set SectorCount. Callers then fetch sectors through TryGetSector or
' ReadBytes, which check the shared ObjectCacheManager first, then a local block cache filled by
' LoadSectors with a read-ahead window, and finally a single-sector read, remembering reads that
' failed. On large disks, DetermineReadAheadSize times several window sizes and stores the fastest
' per disk name in PersistentCache. DiskInfo, FormFactor and DiskCapabilities hold the descriptive
' data for a disk, and Dispose releases the handle and the native read buffer.
Imports System.Runtime.InteropServices

Partial Module DiskAccess

    ''' <summary>
    ''' SetErrorMode replaces the whole process error mode with dw and returns the previous mode,
    ''' which SuppressCriticalErrors discards.
    ''' </summary>
    Public Declare Function SetErrorMode Lib "kernel32" (ByVal dw As Integer) As Integer
    Const SEM_FAILCRITICALERRORS As Integer = 1

    ''' <summary>
    ''' Sets the mode to SEM_FAILCRITICALERRORS alone, so Windows reports critical errors such as an
    ''' unready drive to this process instead of showing a system message box, and clears any other
    ''' mode flags set earlier.
    ''' </summary>
    Friend Sub SuppressCriticalErrors()
        SetErrorMode(SEM_FAILCRITICALERRORS)
    End Sub

    Partial Friend MustInherit Class DiskBase
        Implements IDisposable

        ''' <summary>
        ''' Starts as an EmptyNode, so the field is not Nothing before a subclass assigns a real
        ''' node.
        ''' </summary>
        Friend Stream As SchemeLoader.SchemeNode = New SchemeLoader.EmptyNode()
        ''' <summary>
        ''' Opened by the subclass constructor; DetectSize, LoadSectors and Release all use it, so
        ''' it must be set before DetectSize runs.
        ''' </summary>
        Protected Handle As UInteger
        Protected Info As DiskInfo = New DiskInfo()
        Friend FirstSector As Long = 0
        Friend LastSector As Long = 0
        Protected Disposed As Boolean = False
        Protected SectorCount As Long = 0
        ''' <summary>
        ''' Holds only the block from the latest LoadSectors call, because LoadSectors clears its
        ''' target before filling it; keys are absolute sector numbers.
        ''' </summary>
        Private ReadCache As New SortedList(Of Long, Buffers.DataBuffer)()
        ''' <summary>
        ''' Sectors whose single-sector read failed; TryGetSector returns False for them without
        ''' touching the disk again.
        ''' </summary>
        Private FailedSectors As New BinaryHelpers.MemoryAwareSet(Of Long)()
        Protected Path As String = String.Empty
        ''' <summary>
        ''' Unmanaged read buffer that only grows and is reused across reads; Release frees it only
        ''' when NativeBufferSize is above zero.
        ''' </summary>
        Private NativeBuffer As IntPtr = IntPtr.Zero
        Private NativeBufferSize As Integer = 0
        ''' <summary>
        ''' Managed copy of NativeBuffer, resized together with it, from which each 512-byte sector
        ''' is cut.
        ''' </summary>
        Private ReadBuffer(0) As Byte
        ''' <summary>
        ''' Read-ahead window in sectors; 128 sectors is 64 KiB. DetermineReadAheadSize may replace
        ''' it.
        ''' </summary>
        Private ReadAheadSize As Long = 128
        ''' <summary>
        ''' Sectors covered by read-ahead windows that failed; any overlap makes TryGetSector fall
        ''' back to a single-sector read.
        ''' </summary>
        Private FailedReadAhead As New BinaryHelpers.MemoryAwareSet(Of Long)()
        ''' <summary>
        ''' Guards the native buffers, ReadCache and both failure sets, which LoadSectors and
        ''' TryGetSector share.
        ''' </summary>
        Private SyncRoot As Object = New Object()
        ''' <summary>
        ''' These flags let TryGetSector skip set lookups until the first failure has been recorded.
        ''' </summary>
        Private HasFailedSectors As Boolean = False
        Private HasFailedReadAhead As Boolean = False

        Friend MustOverride Function GetDiskFormat() As DiskFormat
        Friend MustOverride Function GetMediaType() As DiskMediaType
        Friend MustOverride Function GetStatus() As DiskStatus
        Friend MustOverride Function GetImageIndex() As Integer
        Friend MustOverride Function GetFilePath() As String

        Public Sub New()
        End Sub

        Friend Function GetInfo() As DiskInfo
            Trace.Assert(Info IsNot Nothing)
            Return Info
        End Function

        ''' <summary>
        ''' Frees the native buffer before closing the handle. Disposed makes a second call do
        ''' nothing, and the disposing argument is not consulted.
        ''' </summary>
        Protected Overridable Sub Release(ByVal disposing As Boolean)
            If Not Disposed Then
                If NativeBufferSize > 0 Then
                    Marshal.FreeHGlobal(NativeBuffer)
                End If
                NativeMethods.CloseHandle(Handle)
                Disposed = True
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Release(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Overridable so a subclass can report a size other than the one DetectSize stored.
        ''' </summary>
        Friend Overridable Function GetSectorCount() As Long
            Return SectorCount
        End Function

        ''' <summary>
        ''' Assumes 512 bytes per sector whatever Info.BytesPerSector says, so 1,000,000 sectors
        ''' gives 512,000,000 bytes.
        ''' </summary>
        Friend Function GetSizeInBytes() As Long
            Return GetSectorCount() * 512
        End Function

        ''' <summary>
        ''' Only solid-state and rotational media get a name; removable, virtual and any other type
        ''' return an empty string.
        ''' </summary>
        Friend Function GetMediaTypeName() As String
            Select Case GetMediaType
                Case DiskMediaType.SolidState
                    Return ResourceStringReader.GetResourceString(-2003448241)
                Case DiskMediaType.Rotational
                    Return ResourceStringReader.GetResourceString(-2003448267)
                Case DiskMediaType.Removable, DiskMediaType.Virtual
                    Return String.Empty
                Case Else
                    Return String.Empty
            End Select
        End Function

        Friend Overridable Function GetName() As String
            Return Path
        End Function

        ''' <summary>
        ''' Reported sector size, never below 512: a BytesPerSector of 4096 gives 4096, and a
        ''' BytesPerSector of 0 gives 512.
        ''' </summary>
        Friend Function GetSectorSize() As ULong
            Return CULng(Math.Max(Info.BytesPerSector, 512L))
        End Function

        ''' <summary>
        ''' GetSectorCount()/2048 is the size in MiB, so disks under 3056 MiB (6,258,688 sectors)
        ''' keep the current window. Otherwise a stored size for this disk name is reused, and the
        ''' four candidates are timed only when no usable stored size exists.
        ''' </summary>
        Friend Sub DetermineReadAheadSize()
            If GetSectorCount() / 2048 < 3056 Then
                Return
            End If
            If GetName() <> String.Empty Then
                ' The key is a resource prefix plus the disk name at machine scope; a stored value
                ' of 32 or less is ignored and the benchmark runs.
                Dim storedSize As Integer = CInt(PersistentCache.GetValue(ResourceStringReader.GetResourceString(-2003448273) & GetName(), PersistentCache.CacheScope.Machine))
                If storedSize > 32 Then
                    ReadAheadSize = storedSize
                    Return
                End If
            End If
            ' Only the keys matter: candidate window sizes in sectors, enumerated in ascending
            ' order.
            Dim candidates As New SortedDictionary(Of Long, Double)()
            candidates.Add(64, 0)
            candidates.Add(128, 0)
            candidates.Add(256, 0)
            candidates.Add(512, 0)
            Dim rates As New SortedDictionary(Of Long, Double)()
            ProgressDialogHelpers.ShowProgressDialog(ResourceStringReader.GetResourceString(-2003448290), False, True)
            ' The Finally block hides the dialog on every exit, including cancel and exceptions.
            Try
                Dim index As Long = 0
                For Each candidate As KeyValuePair(Of Long, Double) In candidates
                    index += 1
                    ProgressDialogHelpers.SetStatusAndProgress(ResourceStringReader.GetResourceString(-2003448065) & index.ToString() & ResourceStringReader.GetResourceString(-2003448104) & candidates.Count.ToString(), -1)
                    ' Emptying the shared object cache keeps earlier sectors from being served
                    ' from memory during timing.
                    ObjectCacheManager.ClearCache()
                    ' Each candidate starts at a random sector between 10,000 and the middle of
                    ' the disk.
                    Dim lowSector As Long = 10000
                    Dim highSector As Long = GetSectorCount() \ 2
                    If lowSector > highSector Then
                        lowSector = 0
                    End If
                    Dim sector As Long = RandomUtil.NextLongInRange(lowSector, highSector)
                    ' This first read is untimed and only positions the handle and sizes the
                    ' buffers.
                    LoadSectors(sector, CInt(candidate.Key), ReadCache)
                    Dim timer As New Utilities.ElapsedTimer()
                    Dim reads As Long = 0
                    ' Reads consecutive windows for five seconds, counting only successful reads,
                    ' while pumping events so Cancel works.
                    Do
                        sector += candidate.Key
                        If LoadSectors(sector, CInt(candidate.Key), ReadCache) Then reads += 1
                        Utilities.PumpEvents()
                        If ProgressDialogHelpers.IsCancelRequested() Then
                            ' On cancel the default window is restored and nothing is saved.
                            ReadAheadSize = 128
                            Return
                        End If
                    Loop While timer.GetElapsedMilliseconds() < 5000
                    Trace.Assert(timer.GetElapsedMilliseconds() > 0)
                    ' Rate in MiB per second: 100 reads of 512 sectors in 5000 ms gives
                    ' 1000*100*512/5000/2048 = 5.
                    rates.Add(candidate.Key, 1000.0 * reads * candidate.Key / timer.GetElapsedMilliseconds() / 2048)
                Next
                Dim bestRate As Double = 0
                ' Because a rate must be strictly greater to win, a tie keeps the smaller size,
                ' which is enumerated first; if every rate is 0, ReadAheadSize keeps its previous
                ' value.
                For Each rate As KeyValuePair(Of Long, Double) In rates
                    Logger.Log(ResourceStringReader.GetResourceString(-2003448115) & rate.Key.ToString() & ResourceStringReader.GetResourceString(-2003450859) & rate.Value.ToString(ResourceStringReader.GetResourceString(-2003448132)))
                    If rate.Value > bestRate Then
                        ReadAheadSize = rate.Key
                        bestRate = rate.Value
                    End If
                Next
                If GetName() <> String.Empty Then
                    ' Saved under the key read above, so later runs for this disk name skip the
                    ' benchmark.
                    PersistentCache.SetValue(ResourceStringReader.GetResourceString(-2003448273) & GetName(), PersistentCache.CacheScope.Machine, ReadAheadSize)
                End If
            Finally
                ProgressDialogHelpers.HideProgressDialog()
            End Try
        End Sub

        ''' <summary>
        ''' Seeks to firstSector and reads count sectors from the handle, returning False if the
        ''' seek or the read fails. With a target list, the list is cleared and refilled with one
        ''' DataBuffer per sector, each also registered in ObjectCacheManager; with target Nothing,
        ''' only the read is done.
        ''' </summary>
        Friend Function LoadSectors(ByVal firstSector As Long, ByVal count As Integer, ByVal target As SortedList(Of Long, Buffers.DataBuffer)) As Boolean
            Trace.Assert(count > 0)
            ' The byte offset is split into 32-bit halves for SetFilePointer: sector 10,000,000 is
            ' offset 5,120,000,000, giving high 1 and low 825,032,704.
            Dim offset As Long = firstSector * 512
            Dim low As UInteger = CUInt(offset Mod 4294967296L)
            Dim high As UInteger = CUInt(offset \ 4294967296L)
            Dim result As UInteger = NativeMethods.SetFilePointer(Handle, low, high, MoveMethod.FileBegin)
            ' SetFilePointer returns the low half of the new position, so any other value means
            ' the seek did not land where asked.
            If result <> low Then
                Return False
            End If
            If high <> offset \ 4294967296L Then
                Return False
            End If
            Dim byteCount As Integer = count * 512
            SyncLock SyncRoot
                ' Both buffers only grow; a smaller request reuses the larger buffer and copies
                ' just byteCount bytes out of it.
                If NativeBufferSize = 0 Then
                    NativeBuffer = Marshal.AllocHGlobal(byteCount)
                    NativeBufferSize = byteCount
                    ReDim ReadBuffer(NativeBufferSize - 1)
                ElseIf NativeBufferSize < byteCount Then
                    Marshal.FreeHGlobal(NativeBuffer)
                    ReDim ReadBuffer(byteCount - 1)
                    NativeBuffer = Marshal.AllocHGlobal(byteCount)
                    NativeBufferSize = byteCount
                End If
                Dim bytesRead As Integer = 0
                If Not NativeMethods.ReadFile(Handle, NativeBuffer, byteCount, bytesRead, IntPtr.Zero) Then
                    Return False
                End If
                If target Is Nothing Then
                    Return True
                End If
                Marshal.Copy(NativeBuffer, ReadBuffer, 0, byteCount)
                ' Earlier sectors leave ReadCache here and must then come from ObjectCacheManager
                ' or a new read.
                target.Clear()
                For i As Long = 0 To count - 1
                    Dim entry As New Buffers.DataBuffer()
                    Array.Copy(ReadBuffer, 512L * i, entry.Bytes, 0L, 512L)
                    target.Add(firstSector + i, entry)
                    ObjectCacheManager.AddEntry(Me, firstSector + i, entry)
                Next
                Return True
            End SyncLock
        End Function

        Friend Function GetReadAheadSectors() As Long
            Return ReadAheadSize
        End Function

        ''' <summary>
        ''' Looks in this order: range check, ObjectCacheManager, known-bad sectors, ReadCache, a
        ''' read-ahead window, then a single sector. On failure it returns False and leaves buffer
        ''' as Buffers.SharedBuffer.
        ''' </summary>
        Friend Overridable Function TryGetSector(ByVal sector As Long, ByRef buffer As Buffers.DataBuffer) As Boolean
            buffer = Buffers.SharedBuffer
            If sector < 0 Then
                Return False
            End If
            If sector >= GetSectorCount() Then
                Return False
            End If
            If ObjectCacheManager.TryGetEntry(Me, sector, buffer) Then
                Return True
            End If
            SyncLock SyncRoot
                If HasFailedSectors AndAlso FailedSectors.ContainsEntry(sector) Then
                    Return False
                End If
                If ReadCache.ContainsKey(sector) Then
                    buffer = ReadCache(sector)
                    Return True
                End If
                Dim readAhead As Boolean = True
                ' With a 128-sector window, a failed window at 1000 marks sectors 1000–1127, so a
                ' later request for 1050 finds 1050 in the set and reads one sector.
                If HasFailedReadAhead Then
                    For i As Integer = 0 To CInt(ReadAheadSize - 1)
                        If FailedReadAhead.ContainsEntry(sector + i) Then
                            readAhead = False
                            Exit For
                        End If
                    Next
                End If
                ' A window that would reach the end is not tried: with 1,000,000 sectors and a
                ' 128-sector window, a request for sector 999,872 gives 1,000,000 and reads one
                ' sector.
                If sector + ReadAheadSize >= GetSectorCount() Then
                    readAhead = False
                End If
                If readAhead Then
                    If LoadSectors(sector, CInt(ReadAheadSize), ReadCache) Then
                        Trace.Assert(ReadCache.ContainsKey(sector))
                        buffer = ReadCache(sector)
                        Return True
                    End If
                    ' Every sector of the failed window is recorded. On out-of-memory the set is
                    ' emptied and memory collected, which forgets earlier failures while
                    ' HasFailedReadAhead stays True.
                    Try
                        For i As Integer = 0 To CInt(ReadAheadSize - 1)
                            FailedReadAhead.AddEntry(sector + i)
                        Next
                    Catch ex As OutOfMemoryException
                        FailedReadAhead.ClearEntries()
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        GC.Collect()
                    End Try
                    HasFailedReadAhead = True
                End If
                ' Single-sector read, used after read-ahead was skipped or failed.
                If LoadSectors(sector, 1, ReadCache) Then
                    Trace.Assert(ReadCache.ContainsKey(sector))
                    buffer = ReadCache(sector)
                    Return True
                End If
                ' A sector that fails even alone is remembered so it is not retried; out-of-memory
                ' clears the set the same way.
                Try
                    FailedSectors.AddEntry(sector)
                Catch ex As OutOfMemoryException
                    FailedSectors.ClearEntries()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    GC.Collect()
                End Try
                HasFailedSectors = True
                Return False
            End SyncLock
        End Function

        ''' <summary>
        ''' GetFileSize serves ordinary files. When it leaves a nonzero last error, a
        ''' DeviceIoControl query into DiskLengthInfo supplies the length instead. Partial sectors
        ''' are dropped: a 1,000-byte file gives 1 sector, and a 300-byte file gives 0 and throws.
        ''' </summary>
        Protected Sub DetectSize()
            Dim high As UInteger = 0
            Dim low As UInteger = NativeMethods.GetFileSize(Handle, high)
            If Marshal.GetLastWin32Error() = 0 Then
                ' high * 2^32 + low rebuilds the 64-bit size: high 1 and low 0 is 4,294,967,296
                ' bytes, or 8,388,608 sectors.
                SectorCount = (low + high * 4294967296L) \ 512
            Else
                Dim lengthInfo As New DiskLengthInfo()
                ' The structure goes through an unmanaged buffer of its exact marshalled size,
                ' which the Finally block frees on every path.
                Dim infoBuffer As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(lengthInfo))
                Try
                    Dim bytesReturned As Integer = 0
                    If NativeMethods.DeviceIoControl(Handle, 475140, IntPtr.Zero, 0, infoBuffer, Marshal.SizeOf(lengthInfo), bytesReturned, IntPtr.Zero) Then
                        Marshal.PtrToStructure(infoBuffer, lengthInfo)
                        SectorCount = lengthInfo.Length \ 512
                    Else
                        Logger.Log(ResourceStringReader.GetResourceString(-2003448137) & Marshal.GetLastWin32Error().ToString())
                    End If
                Finally
                    Marshal.FreeHGlobal(infoBuffer)
                End Try
            End If
            ' If the device query failed, SectorCount keeps its earlier value, which is 0 on a new
            ' object, so this throws.
            If GetSectorCount() <= 0 Then
                Throw New Exception(ResourceStringReader.GetResourceString(-2003448185))
            End If
            Logger.Log(ResourceStringReader.GetResourceString(-2003447972) & CStr(GetSectorCount()))
        End Sub

        ''' <summary>
        ''' Tag links the list item back to this disk. The group is chosen by the DiskFormat value
        ''' used as a group index, and only when the view already has groups.
        ''' </summary>
        Friend Overridable Sub AddToListView(ByVal item As ListViewItem, ByVal view As ListView)
            item.ImageIndex = GetImageIndex
            If view IsNot Nothing AndAlso view.Groups.Count > 0 Then
                view.Groups(GetDiskFormat).Items.Add(item)
            End If
            item.Tag = Me
        End Sub

        ''' <summary>
        ''' Builds a throwaway item with no view, so an override's text can be read without adding
        ''' anything to a list.
        ''' </summary>
        Friend Overridable Function GetListViewText() As String
            Dim item As New ListViewItem()
            AddToListView(item, Nothing)
            Return item.Text
        End Function

        ''' <summary>
        ''' Disks match if they are the same object, or if their sector counts and names agree and
        ''' the name is non-empty. With empty names, a type-specific path decides, and file paths
        ''' are compared case-insensitively.
        ''' </summary>
        Friend Function IsSameDisk(ByVal other As DiskBase) As Boolean
            Dim thisDisk As DiskBase = Me
            If other Is Nothing Then
                Return False
            End If
            If Equals(other) Then
                Return True
            End If
            If other.GetSectorCount() <> GetSectorCount() Then
                Return False
            End If
            If GetName() <> other.GetName() Then
                Return False
            End If
            If GetName() <> String.Empty Then
                Return True
            End If
            If TypeOf Me Is SmartNative.PhysicalDisk Then
                Return TypeOf other Is SmartNative.PhysicalDisk AndAlso DirectCast(thisDisk, SmartNative.PhysicalDisk).GetDevicePath() = DirectCast(other, SmartNative.PhysicalDisk).GetDevicePath()
            End If
            If TypeOf Me Is FileDisk Then
                Return TypeOf other Is FileDisk AndAlso DirectCast(thisDisk, FileDisk).GetOpenedPath().ToLower() = DirectCast(other, FileDisk).GetOpenedPath().ToLower()
            End If
            ' Any other subclass must be a VolumeDisk. New subclasses need their own branch
            ' above.
            Trace.Assert(TypeOf Me Is Volumes.VolumeDisk)
            Return TypeOf other Is Volumes.VolumeDisk AndAlso DirectCast(thisDisk, Volumes.VolumeDisk).FilePath = DirectCast(other, Volumes.VolumeDisk).FilePath
        End Function

        ''' <summary>
        ''' Returns count bytes starting offset bytes into sector, crossing sector boundaries. A
        ''' supplied first buffer is dropped when offset moves past that sector: sector 10, offset
        ''' 1300, count 600 moves to sector 12 at offset 276, then copies 236 bytes from sector 12
        ''' and 364 from sector 13.
        ''' </summary>
        Friend Function ReadBytes(ByVal sector As Long, ByVal offset As Integer, ByVal count As Integer, ByVal first As Buffers.DataBuffer) As Byte()
            Trace.Assert(offset >= 0, ResourceStringReader.GetResourceString(-2003447992))
            Dim skippedSectors As Long = offset \ 512L
            offset = CInt(offset Mod 512L)
            If skippedSectors > 0 Then
                first = Nothing
            End If
            sector += skippedSectors
            Trace.Assert(count > 0, ResourceStringReader.GetResourceString(-2003447997))
            Trace.Assert(offset < 512, ResourceStringReader.GetResourceString(-2003448005))
            Dim result(count - 1) As Byte
            Dim position As Integer = 0
            Dim nextBuffer As Buffers.DataBuffer = Buffers.SharedBuffer
            If first Is Nothing Then
                ' The result of TryGetSector is ignored, so a sector that cannot be read
                ' contributes whatever Buffers.SharedBuffer holds.
                TryGetSector(sector, first)
            End If
            Do While count > 0
                Dim chunk As Integer
                If position = 0 Then
                    chunk = Math.Min(512 - offset, count)
                    Array.Copy(first.Bytes, offset, result, position, chunk)
                Else
                    ' After the first chunk, every copy starts at byte 0 of the next sector.
                    chunk = Math.Min(512, count)
                    sector += 1
                    TryGetSector(sector, nextBuffer)
                    Array.Copy(nextBuffer.Bytes, 0, result, position, chunk)
                End If
                count -= chunk
                position += chunk
            Loop
            Return result
        End Function

        ''' <summary>
        ''' Sequential layout with 8-byte packing so that Marshal.SizeOf and PtrToStructure match
        ''' the output buffer. Only Length is read; the other fields set its offset and the total
        ''' size.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=8)>
        Friend NotInheritable Class DiskLengthInfo
            Private StartingOffset As Long
            Friend Length As Long
            Private HiddenSectors As UInteger
            Private PartitionNumber As UInteger
            Private PartitionType As Byte
            Private BootIndicator As Boolean
            Private RecognizedPartition As Boolean
            Private RewritePartition As Boolean
        End Class

    End Class

    ''' <summary>
    ''' The defaults describe a disk whose details were never filled in: a resource-string model
    ''' name, empty identity strings, 512-byte sectors and zero sizes.
    ''' </summary>
    Friend NotInheritable Class DiskInfo
        Friend Model As String = ResourceStringReader.GetResourceString(-2003448231)
        Friend SerialNumber As String = String.Empty
        Friend FirmwareRevision As String = String.Empty
        Friend InterfaceName As String = String.Empty
        Friend Manufacturer As String = String.Empty
        Friend Description As String = String.Empty
        Friend Capabilities As DiskCapabilities
        Friend UnitCount As Integer = 1
        Friend BytesPerSector As ULong = 512
        Friend BytesPerPhysicalSector As ULong = 512
        ''' <summary>
        ''' Unknown (255) is the default and is distinct from NotReported (0).
        ''' </summary>
        Friend FormFactor As FormFactor = FormFactor.Unknown
        Friend Capacity As ULong = 0
        Friend AvailableBytes As ULong = 0
        Friend RotationRate As UInteger = 0
        Friend ModelHex As String = String.Empty
        Friend RevisionHex As String = String.Empty
        Friend SerialHex As String = String.Empty
        Friend QueueDepth As Integer = 0
        Friend NvCacheSize As ULong = 0
    End Class

    Friend Enum FormFactor As Byte
        NotReported = 0
        Inch5Point25 = 1
        Inch3Point5 = 2
        Inch2Point5 = 3
        Inch1Point8 = 4
        Ff_Small = 5
        Unknown = 255
    End Enum

    ''' <summary>
    ''' Each member is a single bit, so capabilities combine with Or and are tested with And.
    ''' </summary>
    <Flags>
    Friend Enum DiskCapabilities As ULong
        SMART = 1
        TRIM = 2
        NCQ = 4
        PhyEvents = 8
        TrustedComputing = 16
        SoftwareSettingsPreservation = 32
        HostProtectedArea = 64
        ReadLookAhead = 128
        VolatileWriteCache = 256
        Security = 512
        DeviceConfigurationOverlay = 1024
        Lba48 = 2048
        PowerOnInStandby = 4096
        AcousticManagement = 8192
        AdvancedPowerManagement = 16384
        CfaFeatureSet = 32768
        TCQ = 65536
        DownloadMicrocode = 131072
        GplFeatureSet = 262144
        Sanitize = 524288
        CFast = 1048576
        NcqPriority = 2097152
        Streaming = 4194304
        WorldWideName = 8388608
        MediaCardPassThrough = 16777216
        ExtendedPowerConditions = 33554432
        ExtendedStatusReporting = 67108864
        FreeFallControl = 134217728
        WriteReadVerify = 268435456
    End Enum

End Module
