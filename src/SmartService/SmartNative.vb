' Reads identity, health, SMART and capability data from a physical disk through device control
' requests, and writes raw sectors to it. PhysicalDisk opens the device handle in its constructor
' and then runs ReadDeviceInformation. That method fills the inherited Info from the storage
' descriptor, failure prediction, version, geometry and IDENTIFY data. ReadSmartAttributes runs on
' demand and sends, in order, a version query, an enable request, a value read and a threshold
' read. Each request copies one of the fixed-layout classes in this module into or out of HGlobal
' memory. ScanDrives finds, locks and optionally dismounts the volumes on this disk, and
' ReleaseDevices unlocks them and refreshes the disk.
Imports System.IO
Imports System.Runtime.InteropServices

Friend Module SmartNative

    Friend Sub NoOpStart()
    End Sub

    Friend Sub NoOpStop()
    End Sub

    ' Output buffer of a SMART receive command
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class SmartDataBuffer
        ''' <summary>
        ''' The 16-byte header comes before the returned sector data; only Data is read, and its
        ''' attribute table starts at byte 2.
        ''' </summary>
        <FieldOffset(0)> Friend Flags As UInteger
        <FieldOffset(4)> Friend Status As Byte
        <FieldOffset(5)> Friend ErrorCode As Byte
        <FieldOffset(6)> Friend Count As UShort
        <FieldOffset(8)> Friend Tag As ULong
        ''' <summary>
        ''' Data is marshaled as 8192 single bytes from byte 16, so Marshal.SizeOf gives 8208 as the
        ''' output size of each SMART request.
        ''' </summary>
        <FieldOffset(16), MarshalAs(UnmanagedType.ByValArray, SizeConst:=8192, ArraySubType:=UnmanagedType.U1)>
        Friend Data(8192) As Byte
    End Class

    ' Result of the SMART version query
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class IdeRegisters
        ''' <summary>
        ''' Only Status, a 32-bit value at byte 4, is read, and ReadSmartAttributes tests its 4 bit;
        ''' the four reserved words bring the size to 24 bytes, which is the output size passed to
        ''' the version request.
        ''' </summary>
        <FieldOffset(0)> Friend Feature As Byte
        <FieldOffset(1)> Friend SectorCount As Byte
        <FieldOffset(2)> Friend SectorNumber As Byte
        <FieldOffset(3)> Friend DriveHead As Byte
        <FieldOffset(4)> Friend Status As UInteger
        <FieldOffset(8)> Private Reserved1 As UInteger
        <FieldOffset(12)> Private Reserved2 As UInteger
        <FieldOffset(16)> Private Reserved3 As UInteger
        <FieldOffset(20)> Private Reserved4 As UInteger
    End Class

    Friend NotInheritable Class PhysicalDisk
        Inherits DiskAccess.DiskBase

        ''' <summary>
        ''' Model, revision and vendor are set from the storage descriptor in ReadDeviceInformation
        ''' and stay empty when that request or its parsing fails.
        ''' </summary>
        Private mModel As String = String.Empty
        Private mRevision As String = String.Empty
        ''' <summary>
        ''' SerialNumber is cleared when it is shorter than 6 characters or has fewer than 4
        ''' distinct characters, so it can be empty even when the descriptor reported a serial.
        ''' </summary>
        Friend SerialNumber As String = String.Empty
        Private mVendor As String = String.Empty
        ''' <summary>
        ''' Media type is taken from the descriptor's Spare byte and stays Unknown if the descriptor
        ''' is not read or the cast fails.
        ''' </summary>
        Private mMediaType As DiskAccess.DiskBase.DiskMediaType = DiskAccess.DiskBase.DiskMediaType.Unknown
        ''' <summary>
        ''' Status changes only when the failure prediction request succeeds; otherwise it stays
        ''' Unknown.
        ''' </summary>
        Protected Status As DiskAccess.DiskStatus = DiskAccess.DiskStatus.Unknown
        ''' <summary>
        ''' The device number is appended to a resource prefix to build the device path, and
        ''' ScanDrives compares it as text with the disk numbers of volume extents.
        ''' </summary>
        Private mDeviceNumber As String = String.Empty
        ''' <summary>
        ''' Version stays empty unless the version request succeeds.
        ''' </summary>
        Friend Version As String = String.Empty
        ''' <summary>
        ''' Unmanaged staging buffer owned by this instance for WriteSectors; it only grows, and
        ''' mWriteBufferSize holds its capacity, with zero meaning nothing has been allocated yet.
        ''' </summary>
        Private mWriteBuffer As IntPtr = IntPtr.Zero
        Private mWriteBufferSize As Integer = 0

        ''' <summary>
        ''' An open failure throws before any query runs, so the constructor never completes with
        ''' the failure handle value. DetectSize runs before ReadDeviceInformation.
        ''' </summary>
        Public Sub New(ByVal deviceNumber As String)

            ' Store the number of the drive that we're operating upon
            mDeviceNumber = deviceNumber

            ' Open a handle to the physical device (read/write, shared, no buffering)
            Handle = NativeMethods.CreateFileW(ResourceStringReader.GetResourceString(-2003451566) & mDeviceNumber, &HC0000000, 3, IntPtr.Zero, 3, &H20000000, IntPtr.Zero)

            ' Check for errors
            If Handle = UInteger.MaxValue Then
                ' The Handle check compares against UInteger.MaxValue because the handle is held
                ' as an unsigned value. The exception message carries only the device number and
                ' no Win32 error code.
                Throw New Exception(ResourceStringReader.GetResourceString(-2003451590) & mDeviceNumber)
            End If

            ' Initialize all information
            DetectSize()
            ' Most query failures inside ReadDeviceInformation are logged or end it early rather
            ' than being thrown, so construction can finish with only part of Info filled.
            ReadDeviceInformation()

        End Sub

        ' Read SMART information from the device
        ' Returns nothing if not SMART capable (or SMART disabled)
        Friend Function ReadSmartAttributes() As SortedList(Of Byte, Smart.SmartAttribute)

            ' Create the list to store SMART attributes in
            Dim attributes As New SortedList(Of Byte, Smart.SmartAttribute)

            ' bytesReturned is shared by all the requests in this method and never checked;
            ' success is judged only by each call's Boolean result.
            Dim bytesReturned As UInteger = 0

            ' The SMART version information will be returned here
            Dim smartVersion As New IdeRegisters

            ' Use a pointer to send the correct structure to DeviceIoControl
            Dim smartVersionPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(smartVersion))
            ' A Return inside this Try still runs Finally, so the version buffer is freed on every
            ' path.
            Try

                ' Ask the drive for its SMART version and capabilities
                If Not NativeMethods.DeviceIoControl(Handle, &H74080, IntPtr.Zero, 0, smartVersionPtr, Marshal.SizeOf(smartVersion), bytesReturned, IntPtr.Zero) Then

                    ' Couldn't run the command, return nothing
                    Return Nothing

                End If

                Marshal.PtrToStructure(smartVersionPtr, smartVersion)

            Finally

                ' Free the memory allocated for the buffer
                Marshal.FreeHGlobal(smartVersionPtr)

            End Try

            ' Check to see if SMART commands are supported
            If (smartVersion.Status And 4) = 0 Then
                ' Nothing means "no SMART data", which is different from an empty list; a capable
                ' drive whose table has only zero Ids yields an empty list.
                Logger.Log(ResourceStringReader.GetResourceString(-2003451623))
                Return Nothing
            End If

            ' Initialize a command struct to pass commands to the device
            Dim command As New AtaPassThroughBuffer

            ' Store the results of the commands in this buffer
            Dim data As New SmartDataBuffer

            ' Both buffers are freed in Finally, including on each early Return below. The one
            ' data buffer is reused by all three requests, and each PtrToStructure replaces the
            ' previous contents.
            Dim commandPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(command))
            Dim dataPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(data))
            Try

                ' Setup the command to enable SMART
                command.Protocol = 216
                ' The first request sends Protocol 216 with these register values through control
                ' code &H7C084. The two later requests keep every other field and change only
                ' Protocol, and they use code &H7C088.
                command.Flags = 1
                command.Command = 1
                command.Device = 79
                command.Feature = 194
                command.SectorCount = 160
                command.LbaLow = 176

                ' Copy the command into the buffer so it can be sent
                Marshal.StructureToPtr(command, commandPtr, False)

                ' Execute the command
                If Not NativeMethods.DeviceIoControl(Handle, &H7C084, commandPtr, Marshal.SizeOf(command), dataPtr, Marshal.SizeOf(data), bytesReturned, IntPtr.Zero) Then

                    ' Couldn't run the command, log it
                    Logger.Log(ResourceStringReader.GetResourceString(-2003451401))
                    Return Nothing

                End If

                ' Read the attribute values
                command.Protocol = 208
                ' StructureToPtr must be repeated after each field change because the native call
                ' reads commandPtr, not the managed object.
                Marshal.StructureToPtr(command, commandPtr, False)

                If Not NativeMethods.DeviceIoControl(Handle, &H7C088, commandPtr, Marshal.SizeOf(command), dataPtr, Marshal.SizeOf(data), bytesReturned, IntPtr.Zero) Then

                    ' Couldn't run the command, log it
                    Logger.Log(ResourceStringReader.GetResourceString(-2003451433))
                    Return Nothing

                End If

                Marshal.PtrToStructure(dataPtr, data)

                Dim entry As SmartAttributeEntry
                Dim attribute As Smart.SmartAttribute
                ' The table holds 30 entries of 12 bytes starting at byte 2 of Data. Entry i
                ' starts at 2 + 12i, so entry 29 covers bytes 350 to 361.
                For i As Integer = 0 To 29

                    ' SmartAttributeEntry copies its fields out of the byte array, so the
                    ' threshold read that later overwrites data does not change entries already
                    ' built.
                    entry = New SmartAttributeEntry(data.Data, 2 + i * 12)

                    ' If the attribute returned by the drive is 0, then the attribute is not used
                    ' so don't try to add it to the list
                    If entry.Id <> 0 Then

                        ' Threshold starts at 0 and is filled from the threshold table below; an
                        ' attribute with no matching threshold entry keeps 0. A repeated Id
                        ' replaces the earlier attribute because the list is written through its
                        ' indexer.
                        attribute = New Smart.SmartAttribute
                        attribute.RawValue = entry.GetRawValue()
                        attribute.Threshold = 0
                        attribute.CurrentValue = entry.Current
                        attribute.WorstValue = entry.Worst
                        ' Bit 0 of the 16-bit flags word gives IsPreFailure: Flags 3 gives True,
                        ' and Flags 2 gives False.
                        attribute.IsPreFailure = Not ((entry.Flags And 1) = 0)

                        ' Add the attribute to the list
                        attributes(entry.Id) = attribute

                    End If

                Next

                ' Read the attribute thresholds
                command.Protocol = 209
                Marshal.StructureToPtr(command, commandPtr, False)

                If Not NativeMethods.DeviceIoControl(Handle, &H7C088, commandPtr, Marshal.SizeOf(command), dataPtr, Marshal.SizeOf(data), bytesReturned, IntPtr.Zero) Then

                    ' Couldn't run the command, log it
                    Logger.Log(ResourceStringReader.GetResourceString(-2003451471))
                    Return Nothing

                End If

                Marshal.PtrToStructure(dataPtr, data)

                For i As Integer = 0 To 29

                    ' The threshold table uses the same 30 × 12-byte layout; byte 0 of an entry is
                    ' the Id and byte 1 the threshold value.
                    Dim thresholdId As Byte = data.Data(2 + i * 12 + 0)
                    Dim thresholdValue As Byte = data.Data(2 + i * 12 + 1)

                    ' Don't process thresholds if we don't have a corresponding attribute
                    If thresholdId <> 0 AndAlso attributes.ContainsKey(thresholdId) Then
                        ' The zero Id and Ids absent from the value table are skipped, so
                        ' thresholds never add new attributes.
                        attributes(thresholdId).Threshold = thresholdValue
                    End If

                Next

            Finally

                ' Free the allocated memory
                Marshal.FreeHGlobal(commandPtr)
                Marshal.FreeHGlobal(dataPtr)

            End Try

            ' Return the list
            Return attributes

        End Function

        ''' <summary>
        ''' Returns the failure prediction result captured at construction; the drive is not asked
        ''' again.
        ''' </summary>
        Friend Overrides Function GetStatus() As DiskAccess.DiskStatus
            Return Status
        End Function

        ''' <summary>
        ''' Returns the media type taken from the descriptor at construction.
        ''' </summary>
        Friend Overrides Function GetMediaType() As DiskAccess.DiskBase.DiskMediaType
            Return mMediaType
        End Function

        ' Read a zero-terminated string from the buffer
        Private Function ReadString(ByVal buffer As Char(), ByVal offset As Integer) As String

            ' offset indexes Text and has already been reduced by 32 by the caller, so a zero or
            ' negative value means the descriptor gave an offset of 32 or less; that is treated as
            ' no string.
            If offset <= 0 Then
                Return String.Empty
            End If

            Dim result As String = String.Empty
            Try
                ' Reading stops at the first zero char. If none comes before the end of the array,
                ' the IndexOutOfRangeException is swallowed and the characters gathered so far are
                ' kept.
                Do While buffer(offset) <> ChrW(0)
                    result &= buffer(offset)
                    offset += 1
                Loop
            Catch ex As Exception
            End Try

            ' Trim removes leading and trailing whitespace from the gathered characters.
            Return result.Trim()

        End Function

        ' Read a zero-terminated string from the buffer as hex codes
        Private Function ReadHexString(ByVal buffer As Char(), ByVal offset As Integer) As String

            ' Uses the same bounds and end rules as ReadString, but appends each character's code
            ' formatted with a resource format string, with no separator between codes.
            If offset <= 0 Then
                Return String.Empty
            End If

            Dim result As String = String.Empty
            Try
                Do While buffer(offset) <> ChrW(0)
                    result &= Asc(buffer(offset)).ToString(ResourceStringReader.GetResourceString(-2003451506))
                    offset += 1
                Loop
            Catch ex As Exception
            End Try

            Return result.Trim()

        End Function

        ''' <summary>
        ''' Returns the bare device number; GetFilePath adds the prefix that the constructor used to
        ''' open the device.
        ''' </summary>
        Friend Function GetDevicePath() As String
            Return mDeviceNumber
        End Function

        ''' <summary>
        ''' Rebuilds the same path string that the constructor passed to CreateFileW.
        ''' </summary>
        Friend Overrides Function GetFilePath() As String
            Return ResourceStringReader.GetResourceString(-2003451566) & mDeviceNumber
        End Function

        ' Return information about the drive
        Private Sub ReadDeviceInformation()

            ' Sends five requests in order: storage descriptor, failure prediction, version,
            ' geometry and IDENTIFY. The first four only log when they fail. A failed IDENTIFY
            ' returns early and leaves capabilities, queue depth, form factor, cache size and
            ' rotation rate untouched.
            Dim descriptor As New IdentifyInfo
            Dim query As New DeviceSizeInfo
            Dim outputPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(descriptor))
            Dim queryPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(query))
            Dim bytesReturned As Integer = 0

            ' First, get the storage device descriptor
            '-----------------------------------------
            Try

                ' The query object is marshaled as 16 zero bytes of input. The descriptor is also
                ' copied out first so that the output buffer starts initialized.
                Marshal.StructureToPtr(query, queryPtr, False)
                Marshal.StructureToPtr(descriptor, outputPtr, False)

                If NativeMethods.DeviceIoControl(Handle, &H2D1400, queryPtr, Marshal.SizeOf(query), outputPtr, Marshal.SizeOf(descriptor), bytesReturned, IntPtr.Zero) Then

                    Logger.Log(ResourceStringReader.GetResourceString(-2003451519))

                    Try

                        Marshal.PtrToStructure(outputPtr, descriptor)

                        ' Descriptor offsets count from the start of the structure while Text
                        ' begins at byte 32, hence the subtraction; SerialOffset 100 reads from
                        ' Text(68). ModelHex joins the hex of the payload field with the hex of
                        ' the model field.
                        Info.ModelHex = ReadHexString(descriptor.Text, CInt(descriptor.PayloadOffset) - 32) & ReadHexString(descriptor.Text, CInt(descriptor.ModelOffset) - 32)
                        Info.RevisionHex = ReadHexString(descriptor.Text, CInt(descriptor.RevisionOffset) - 32)
                        Info.SerialHex = ReadHexString(descriptor.Text, CInt(descriptor.SerialOffset) - 32)
                        ' The vendor is read from the field at PayloadOffset.
                        mVendor = ReadString(descriptor.Text, CInt(descriptor.PayloadOffset) - 32)
                        Logger.LogFormat(ResourceStringReader.GetResourceString(-2003450273), descriptor.SerialOffset, Info.SerialHex)

                        ' Get serial number
                        SerialNumber = HexStringDecoder.HexToText(ReadString(descriptor.Text, CInt(descriptor.SerialOffset) - 32), True)
                        ' The checks run on the text that HexToText returns. "AB12" is too short
                        ' and is cleared; "AAAA11" passes the length test but has only 2 distinct
                        ' characters, so it is cleared too.
                        If Len(SerialNumber) < 6 Then
                            SerialNumber = String.Empty
                        Else
                            ' Discard serial numbers made of too few different characters
                            Dim characters As New BinaryHelpers.UniqueItemSet(Of Char)
                            For Each character As Char In SerialNumber
                                characters.TryAddItem(character)
                            Next
                            If characters.GetItemCount() < 4 Then
                                SerialNumber = String.Empty
                            End If
                        End If

                        ' Get model number and firmware revision
                        mModel = ReadString(descriptor.Text, CInt(descriptor.ModelOffset) - 32)
                        mRevision = ReadString(descriptor.Text, CInt(descriptor.RevisionOffset) - 32)

                        ' Path is set only when a serial survived the checks; otherwise the
                        ' inherited Path keeps its prior value.
                        If SerialNumber <> String.Empty Then
                            Me.Path = SerialNumber & mModel & mRevision
                        End If

                        Try
                            mMediaType = CType(descriptor.Spare, DiskAccess.DiskBase.DiskMediaType)
                        Catch ex As Exception
                            mMediaType = DiskAccess.DiskBase.DiskMediaType.Unknown
                        End Try

                        Logger.Log(ResourceStringReader.GetResourceString(-2003450299))

                    Catch ex As Exception
                        ' Any exception while parsing the descriptor is logged. The remaining
                        ' requests still run with whatever fields were set before the exception.
                        Logger.LogException(ex)
                    End Try

                Else

                    ' Log the reason
                    Logger.Log(ResourceStringReader.GetResourceString(-2003450338) & Marshal.GetLastWin32Error().ToString())

                End If

            Finally

                ' Free the allocated memory
                Marshal.FreeHGlobal(outputPtr)
                Marshal.FreeHGlobal(queryPtr)

            End Try

            ' Ask the drive whether it predicts a failure
            '--------------------------------------------
            outputPtr = Marshal.AllocHGlobal(516)
            Try

                If NativeMethods.DeviceIoControl(Handle, &H2D1100, IntPtr.Zero, 0, outputPtr, 516, bytesReturned, IntPtr.Zero) Then

                    Logger.Log(ResourceStringReader.GetResourceString(-2003450129))

                    ' Any nonzero first 32-bit value marks a predicted failure. If the request
                    ' fails, Status stays Unknown.
                    If Marshal.ReadInt32(outputPtr, 0) = 0 Then
                        Status = DiskAccess.DiskStatus.Healthy
                    Else
                        Status = DiskAccess.DiskStatus.FailurePredicted
                    End If

                End If

            Finally
                Marshal.FreeHGlobal(outputPtr)
            End Try

            ' Get the version information
            '----------------------------
            Dim versionData As New VersionInfo
            Dim versionPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(versionData))
            ' bytesReturned is reset here but not between the later requests, and nothing reads
            ' it.
            bytesReturned = 0
            Try

                If NativeMethods.DeviceIoControl(Handle, &H41018, IntPtr.Zero, 0, versionPtr, Marshal.SizeOf(versionData), bytesReturned, IntPtr.Zero) Then
                    Marshal.PtrToStructure(versionPtr, versionData)
                    ' The four version bytes are passed to the resource format string as arguments
                    ' 0 to 3.
                    Me.Version = String.Format(ResourceStringReader.GetResourceString(-2003450172), versionData.Major, versionData.Minor, versionData.Build, versionData.Revision)
                End If

            Finally
                Marshal.FreeHGlobal(versionPtr)
            End Try

            ' Info.Model keeps any earlier value when the descriptor gave no model.
            ' FirmwareRevision and SerialNumber are overwritten even with empty strings.
            If mModel <> String.Empty Then
                Info.Model = mModel
            End If
            Info.FirmwareRevision = mRevision
            Info.SerialNumber = SerialNumber

            ' Get the drive geometry
            '-----------------------
            Dim geometry As New CapacityInfo
            Dim geometryPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(geometry))
            Try

                If NativeMethods.DeviceIoControl(Handle, &H70000, IntPtr.Zero, 0, geometryPtr, Marshal.SizeOf(geometry), bytesReturned, IntPtr.Zero) Then
                    Marshal.PtrToStructure(geometryPtr, geometry)
                    ' When the geometry request fails, BytesPerSector keeps its previous value.
                    ' The physical sector and cache sizes below are scaled by it.
                    Info.BytesPerSector = geometry.SectorSize
                    Logger.LogFormat(ResourceStringReader.GetResourceString(-2003450213), Info.BytesPerSector)
                End If

            Finally
                Marshal.FreeHGlobal(geometryPtr)
            End Try

            ' words stays all zero unless IDENTIFY succeeds, and every failing path returns before
            ' words is read.
            Dim words(255) As UShort

            ' Write attributes to the log
            '----------------------------
            Logger.Log(ResourceStringReader.GetResourceString(-2003449991) & mModel)
            Logger.Log(ResourceStringReader.GetResourceString(-2003450004) & mRevision)
            Logger.Log(ResourceStringReader.GetResourceString(-2003450020) & SerialNumber)
            Logger.Log(ResourceStringReader.GetResourceString(-2003450030) & mVendor)

            ' Get the IDENTIFY device data
            '-----------------------------
            Dim identifyCommand As New AtaPassThroughBuffer
            Dim identifyResult As New IdentifyWords
            Dim driveNumber As UInteger = 0

            ' Length 512 and the registers below form the IDENTIFY request. The answer lands in
            ' IdentifyWords, whose 256 words follow a 16-byte header.
            identifyCommand.Length = 512
            identifyCommand.Protocol = 0
            identifyCommand.Flags = 1
            identifyCommand.Command = 1
            identifyCommand.Feature = 0
            identifyCommand.Device = 0
            ' driveNumber is fixed at 0, so this evaluates to &HA0, which is 160; a drive number
            ' of 1 would give 176. The Double from 16.0 is converted for the Or and then narrowed
            ' by CByte.
            identifyCommand.SectorCount = CByte(&HA0 Or ((driveNumber And 1) * 16.0))
            identifyCommand.LbaLow = 236   ' IDENTIFY DEVICE
            identifyCommand.LbaHigh = CByte(driveNumber)

            Dim commandPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(identifyCommand))
            Dim resultPtr As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(identifyResult))
            Dim succeeded As Boolean
            Dim lastError As Integer
            Try

                ' Copy the command into the buffer so it can be sent
                Marshal.StructureToPtr(identifyCommand, commandPtr, False)

                ' On failure, the Win32 error decides between one retry and giving up.
                succeeded = NativeMethods.DeviceIoControl(Handle, &H7C088, commandPtr, Marshal.SizeOf(identifyCommand), resultPtr, Marshal.SizeOf(identifyResult), bytesReturned, IntPtr.Zero)
                If Not succeeded Then

                    lastError = Marshal.GetLastWin32Error()
                    ' Only error 50 triggers the retry. The retry changes LbaLow alone and reuses
                    ' every other field of the command.
                    If lastError = 50 Then

                        ' Not supported, so try the ATAPI identify command
                        identifyCommand.LbaLow = 161   ' IDENTIFY PACKET DEVICE
                        Marshal.StructureToPtr(identifyCommand, commandPtr, False)

                        succeeded = NativeMethods.DeviceIoControl(Handle, &H7C088, commandPtr, Marshal.SizeOf(identifyCommand), resultPtr, Marshal.SizeOf(identifyResult), bytesReturned, IntPtr.Zero)
                        If Not succeeded Then
                            Logger.LogFormat(ResourceStringReader.GetResourceString(-2003450041), Marshal.GetLastWin32Error())
                            ' A Return inside Try still frees both buffers through Finally.
                            Return
                        End If

                    Else
                        ' Any other error is logged with its code and ends the method, skipping
                        ' all IDENTIFY parsing.
                        Logger.LogFormat(ResourceStringReader.GetResourceString(-2003450080), lastError)
                        Return
                    End If

                End If

                ' Read the data back from the drive
                Marshal.PtrToStructure(resultPtr, identifyResult)
                ' words now refers to the marshaled object's array in place of the zeroed local
                ' one.
                words = identifyResult.Words

            Finally

                ' Free the allocated memory
                Marshal.FreeHGlobal(commandPtr)
                Marshal.FreeHGlobal(resultPtr)

            End Try

            ' Get the model number
            '---------------------
            Dim model As String = String.Empty
            Dim word As UShort
            Dim highByte, lowByte As Byte
            ' Words 27 to 46 give 40 characters, each word high byte first, so &H4142 yields "A"
            ' then "B".
            For index As Integer = 27 To 46

                word = words(index)
                highByte = CByte(word \ 256)
                lowByte = CByte(word Mod 256)
                model = model & Chr(highByte) & Chr(lowByte)

            Next
            ' Trim strips the padding so that model can be compared with mModel below.
            model = model.Trim()
            Logger.Log(ResourceStringReader.GetResourceString(-2003450109) & model)

            ' Get the serial number
            '----------------------
            Dim serialText As String = String.Empty
            Dim serialHex As String = String.Empty
            ' Words 10 to 19 give 20 characters in the same high-then-low order. serialHex holds
            ' both bytes of each word, formatted with the same resource format that ReadHexString
            ' uses.
            For index As Integer = 10 To 19

                Dim serialWord As UShort = words(index)
                Dim serialHigh As Byte = CByte(serialWord \ 256)
                Dim serialLow As Byte = CByte(serialWord Mod 256)
                serialText = serialText & Chr(serialHigh) & Chr(serialLow)
                serialHex &= serialHigh.ToString(ResourceStringReader.GetResourceString(-2003451506))
                serialHex &= serialLow.ToString(ResourceStringReader.GetResourceString(-2003451506))

            Next
            Logger.Log(ResourceStringReader.GetResourceString(-2003449871) & serialText)

            ' Fill in what the device descriptor didn't provide
            If Info.SerialHex = String.Empty Then
                ' The IDENTIFY hex serial is used only when the descriptor gave none; a descriptor
                ' value always wins.
                Info.SerialHex = serialHex
            End If

            If Info.SerialNumber = String.Empty Then
                ' Info.SerialNumber is empty here when the descriptor serial was missing or was
                ' cleared by the length or distinct-character checks. In that case the IDENTIFY
                ' serial stands in without being put through those checks.
                Info.SerialNumber = HexStringDecoder.HexToText(serialText, True)
            End If

            ' Only interpret the rest of the data when the identify data belongs to this model
            If model <> mModel Then
                ' When the IDENTIFY model differs from the descriptor model, the method stops here
                ' and Info keeps its earlier capability, queue, form factor, cache and rotation
                ' values. This also happens when the descriptor failed and mModel is empty.
                Return
            End If

            ' Capabilities
            '-------------
            Info.Capabilities = 0
            ' Capabilities has just been cleared and is rebuilt from single bits of IDENTIFY words
            ' 48, 59, 69, 76, 78, 82, 83, 84, 87, 119 and 169. Each test only ORs one flag in, so
            ' the order of the tests does not change the result.
            If (words(76) And &H100) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.NCQ
            End If

            If (words(76) And &H400) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.PhyEvents
            End If

            If (words(76) And &H1000) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.NcqPriority
            End If

            If (words(48) And &H1) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.TrustedComputing
            End If

            If (words(78) And &H40) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.SoftwareSettingsPreservation
            End If

            If (words(82) And &H400) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.HostProtectedArea
            End If

            If (words(82) And &H40) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.ReadLookAhead
            End If

            If (words(82) And &H20) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.VolatileWriteCache
            End If

            If (words(82) And &H2) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.Security
            End If

            If (words(82) And &H1) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.SMART
            End If

            If (words(83) And &H1) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.DownloadMicrocode
            End If

            If (words(83) And &H2) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.TCQ
            End If

            If (words(83) And &H4) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.CfaFeatureSet
            End If

            If (words(83) And &H8) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.AdvancedPowerManagement
            End If

            If (words(83) And &H20) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.PowerOnInStandby
            End If

            If (words(83) And &H200) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.AcousticManagement
            End If

            If (words(83) And &H400) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.Lba48
            End If

            If (words(83) And &H800) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.DeviceConfigurationOverlay
            End If

            If (words(84) And &H20) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.GplFeatureSet
            End If

            If (words(84) And &H10) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.Streaming
            End If

            If (words(59) And &H1000) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.Sanitize
            End If

            If (words(69) And &H8000) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.CFast
            End If

            If (words(87) And &H100) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.WorldWideName
            End If

            If (words(87) And &H8) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.MediaCardPassThrough
            End If

            If (words(119) And &H80) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.ExtendedPowerConditions
            End If

            If (words(119) And &H40) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.ExtendedStatusReporting
            End If

            If (words(119) And &H20) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.FreeFallControl
            End If

            If (words(119) And &H2) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.WriteReadVerify
            End If

            If (words(169) And &H1) <> 0 Then
                Info.Capabilities = Info.Capabilities Or DiskAccess.DiskCapabilities.TRIM
            End If

            ' Queue depth
            Info.QueueDepth = (words(75) And 31) + 1

            ' Physical sector size
            If (words(106) And &H4000) <> 0 AndAlso (words(106) And &H8000) = 0 Then
                ' Word 106 counts only with bit 14 set and bit 15 clear. Its low 4 bits are a
                ' power of two, so 512-byte logical sectors and a value of 3 give 4096. Otherwise
                ' BytesPerPhysicalSector is left unchanged.
                Info.BytesPerPhysicalSector = CULng(Info.BytesPerSector * 2 ^ (words(106) And 15))
            End If

            ' QueueDepth above holds the low 5 bits of word 75 plus one, so it ranges from 1 to
            ' 32: 31 gives 32, and 0 gives 1. The physical sector size logged here may still be
            ' the value Info held before this method.
            Logger.LogFormat(ResourceStringReader.GetResourceString(-2003449882), Info.BytesPerPhysicalSector, Info.BytesPerSector)

            ' Form factor
            Select Case words(168) And 15
                ' Only the low 4 bits of word 168 are used. Values 0 to 5 map to named form
                ' factors, and 6 to 15 map to Unknown.
                Case 0
                    Info.FormFactor = DiskAccess.FormFactor.NotReported
                Case 1
                    Info.FormFactor = DiskAccess.FormFactor.Inch5Point25
                Case 2
                    Info.FormFactor = DiskAccess.FormFactor.Inch3Point5
                Case 3
                    Info.FormFactor = DiskAccess.FormFactor.Inch2Point5
                Case 4
                    Info.FormFactor = DiskAccess.FormFactor.Inch1Point8
                Case 5
                    Info.FormFactor = DiskAccess.FormFactor.Ff_Small
                Case Else
                    Info.FormFactor = DiskAccess.FormFactor.Unknown
            End Select

            ' Non-volatile cache size
            If (words(214) And 17) <> 0 Then
                ' The mask 17 tests bits 0 and 4 together, so either bit enables the size. Words
                ' 215 and 216 form a 32-bit sector count, low word first. With 512-byte sectors,
                ' 215 = 0 and 216 = 1 give 65,536 sectors, or 33,554,432 bytes.
                Info.NvCacheSize = CULng(Info.BytesPerSector * (words(215) + 65536.0 * words(216)))
            End If

            ' Nominal media rotation rate
            Info.RotationRate = words(217)

            ' RotationRate above is word 217 copied unchanged. Each DiskCapabilities member is
            ' logged with one of two suffixes, depending on whether it shares any bit with
            ' Info.Capabilities; a member with value zero always takes the second suffix.
            For Each capability As DiskAccess.DiskCapabilities In [Enum].GetValues(GetType(DiskAccess.DiskCapabilities))
                If (Info.Capabilities And capability) <> 0 Then
                    Logger.Log(capability.ToString() & ResourceStringReader.GetResourceString(-2003449909))
                Else
                    Logger.Log(capability.ToString() & ResourceStringReader.GetResourceString(-2003449922))
                End If
            Next

            Logger.LogFormat(ResourceStringReader.GetResourceString(-2003449934), Info.BytesPerSector, Info.BytesPerPhysicalSector)

            ' Capacity is not set in this method, so the logged value is whatever Info already
            ' held.
            Logger.LogFormat(ResourceStringReader.GetResourceString(-2003449978), BinaryHelpers.FormatByteSize(Info.Capacity), BinaryHelpers.FormatByteSize(Info.NvCacheSize))

            Logger.LogFormat(ResourceStringReader.GetResourceString(-2003450780), Info.FormFactor.ToString(), Info.RotationRate)

        End Sub

        Friend Overrides Function GetListViewText() As String

            ' When vendor and model are both empty, the result reduces to the trimmed separator,
            ' and the fallback text is used only if that trims to empty.
            Dim text As String = (mVendor & ResourceStringReader.GetResourceString(-2003450811) & mModel).Trim()
            If text = String.Empty Then
                text = ResourceStringReader.GetResourceString(-2003450819)
            End If
            Return text

        End Function

        Friend Overrides Sub AddToListView(ByVal item As ListViewItem, ByVal view As ListView)

            ' The caption is a prefix, the device number, a separator and the list view text.
            Dim caption As String = ResourceStringReader.GetResourceString(-2003450847) & mDeviceNumber & ResourceStringReader.GetResourceString(-2003450859) & GetListViewText()
            ' Size is the inherited sector count times a fixed 512, independent of
            ' Info.BytesPerSector.
            Dim sizeText As String = BinaryHelpers.FormatByteSize(GetSectorCount() * 512L)

            If Status = DiskAccess.DiskStatus.FailurePredicted Then
                sizeText &= ResourceStringReader.GetResourceString(-2003450865)
            End If

            If GetMediaTypeName() <> String.Empty Then
                sizeText = sizeText & ResourceStringReader.GetResourceString(-2003450625) & GetMediaTypeName() & ResourceStringReader.GetResourceString(-2003450634)
            End If

            ' The column shows the checked SerialNumber field, not Info.SerialNumber, so a serial
            ' filled in from IDENTIFY data does not appear here.
            Dim serial As String = SerialNumber

            item.Text = caption
            item.SubItems.Add(sizeText)
            item.SubItems.Add(serial)

            ' The base AddToListView runs after the three columns above have been filled.
            MyBase.AddToListView(item, view)

        End Sub

        Friend Overrides Function GetImageIndex() As Integer

            ' Gives 0 or 2 depending on whether a media type name exists, plus 4 on predicted
            ' failure, so the result is 0, 2, 4 or 6.
            Dim index As Integer = 0
            If GetMediaTypeName() <> String.Empty Then
                index = 2
            Else
                index = 0
            End If

            If GetStatus() = DiskAccess.DiskStatus.FailurePredicted Then
                index += 4
            End If

            Return index

        End Function

        Friend Overrides Function GetDiskFormat() As DiskAccess.DiskFormat

            ' Formatted is inferred only from GetMediaTypeName being non-empty, the same test that
            ' GetImageIndex uses.
            If GetMediaTypeName() = String.Empty Then
                Return DiskAccess.DiskFormat.Unformatted
            End If
            Return DiskAccess.DiskFormat.Formatted

        End Function

        ' Find the volumes on this disk, lock them and optionally dismount them
        Friend Function ScanDrives(ByVal dismount As Boolean, ByRef lockedVolumes As List(Of String)) As Boolean

            ' Matching volumes are collected first, then all are locked, then they are dismounted
            ' if asked. On any lock or dismount failure, the volumes still in lockedVolumes are
            ' unlocked, the list is emptied and False is returned. On success the list holds the
            ' volumes that stayed locked, which is none after a full dismount.
            Dim volumes As New List(Of String)

            For Each drive As DriveInfo In DriveInfo.GetDrives()

                ' The trailing separator is removed from the root path before ControlVolume
                ' appends the path to its own prefix.
                Dim volumeName As String = BinaryHelpers.RemoveTrailingSeparator(drive.RootDirectory.FullName)
                Logger.Log(ResourceStringReader.GetResourceString(-2003450642) & volumeName)

                ' The 20484-byte buffer holds the extent count and the entries read below. A
                ' volume whose request fails, or whose drive type ControlVolume refuses, is
                ' skipped.
                Dim extentsPtr As IntPtr = Marshal.AllocHGlobal(20484)
                Try

                    ' Get the disk extents of the volume
                    If ControlVolume(volumeName, &H560000, IntPtr.Zero, 0, extentsPtr, 20484) Then

                        Logger.Log(ResourceStringReader.GetResourceString(-2003450666))

                        ' Entries start at byte 8 and are 24 bytes each: the disk number at +0,
                        ' the starting offset at +8 and the length at +16, both in bytes. Entry 1
                        ' therefore has its disk number at byte 32 and its length at byte 48.
                        Dim extentCount As Integer = Marshal.ReadInt32(extentsPtr, 0)
                        Logger.Log(ResourceStringReader.GetResourceString(-2003450716) & extentCount)

                        For extentIndex As Integer = 0 To extentCount - 1

                            Dim diskNumber As Integer = Marshal.ReadInt32(extentsPtr, 24 * extentIndex + 8)
                            ' Byte values are divided by a fixed 512, for logging only: an offset
                            ' of 1,048,576 gives sector 2048.
                            Dim startSector As Long = Marshal.ReadInt64(extentsPtr, 24 * extentIndex + 8 + 8) \ 512L
                            Dim sectorCount As Long = Marshal.ReadInt64(extentsPtr, 24 * extentIndex + 8 + 8 + 8) \ 512L

                            Logger.Log(ResourceStringReader.GetResourceString(-2003450502) & diskNumber & ResourceStringReader.GetResourceString(-2003450859) & startSector & ResourceStringReader.GetResourceString(-2003450859) & sectorCount)

                            ' Matching compares text, so mDeviceNumber must be the plain decimal
                            ' disk number. A volume with two extents on this disk is added twice.
                            If diskNumber.ToString() = mDeviceNumber Then
                                volumes.Add(volumeName)
                            End If

                        Next

                    End If

                Finally
                    Marshal.FreeHGlobal(extentsPtr)
                End Try

            Next

            ' Lock every volume on this disk
            lockedVolumes = New List(Of String)
            For Each volume As String In volumes
                ' Locks are taken in list order, and each ControlVolume call opens and closes its
                ' own handle.
                If ControlVolume(volume, &H90018, IntPtr.Zero, 0, IntPtr.Zero, 0) Then
                    lockedVolumes.Add(volume)
                Else
                    Logger.Log(ResourceStringReader.GetResourceString(-2003450520) & volume & ResourceStringReader.GetResourceString(-2003450859) & Marshal.GetLastWin32Error())
                    ReleaseDevices(lockedVolumes)
                    lockedVolumes.Clear()
                    Return False
                End If
            Next

            ' Dismount them if requested
            If dismount Then
                For Each volume As String In volumes
                    If ControlVolume(volume, &H90020, IntPtr.Zero, 0, IntPtr.Zero, 0) Then
                        ' A dismounted volume is removed from lockedVolumes, so a later failure
                        ' unlocks only the volumes not yet dismounted.
                        lockedVolumes.Remove(volume)
                    Else
                        ReleaseDevices(lockedVolumes)
                        lockedVolumes.Clear()
                        Return False
                    End If
                Next
            End If

            Return True

        End Function

        ' Send a control code to a volume
        Private Function ControlVolume(ByVal volume As String, ByVal controlCode As Integer, ByVal inBuffer As IntPtr, ByVal inSize As Integer, ByVal outBuffer As IntPtr, ByVal outSize As Integer) As Boolean

            ' Drive types 4 and 5 are refused before any handle is opened, and the caller sees the
            ' same False as for a failed request.
            Dim volumeType As Integer = NativeMethods.GetDriveTypeA(volume)
            If volumeType = 4 Then
                Return False
            End If
            If volumeType = 5 Then
                Return False
            End If

            ' The volume is opened with the same access, sharing, disposition and flag values that
            ' the constructor uses for the disk.
            Dim volumeHandle As UInteger = NativeMethods.CreateFileW(ResourceStringReader.GetResourceString(-2003450555) & volume, &HC0000000, 3, IntPtr.Zero, 3, &H20000000, IntPtr.Zero)
            If volumeHandle = UInteger.MaxValue Then
                Logger.LogFormat(ResourceStringReader.GetResourceString(-2003450562), volume)
                Return False
            End If

            Dim bytesReturned As Integer = 0
            Dim result As Boolean = NativeMethods.DeviceIoControl(volumeHandle, controlCode, inBuffer, inSize, outBuffer, outSize, bytesReturned, IntPtr.Zero)
            ' The handle is closed right after the one request, whatever its result.
            NativeMethods.CloseHandle(volumeHandle)
            Return result

        End Function

        ' Unlock the volumes and refresh the disk properties
        Friend Sub ReleaseDevices(ByVal volumes As List(Of String))

            ' Unlock results are ignored, so every volume is tried even when some unlocks fail.
            For Each volume As String In volumes
                ControlVolume(volume, &H9001C, IntPtr.Zero, 0, IntPtr.Zero, 0)
            Next

            Dim bytesReturned As Integer = 0
            ' This request is sent on the disk handle itself with no buffers, and its result is
            ' not checked.
            NativeMethods.DeviceIoControl(Handle, &H70140, IntPtr.Zero, 0, IntPtr.Zero, 0, bytesReturned, IntPtr.Zero)

        End Sub

        ' Write whole sectors starting at the given sector
        Friend Function WriteSectors(ByVal sector As Long, ByVal data As Byte()) As Boolean

            ' An empty array succeeds without moving the file pointer.
            If data.Length = 0 Then
                Return True
            End If

            ' Trace.Assert reports a length that is not a multiple of 512, but it does not by
            ' itself make the method return False.
            Trace.Assert(data.Length Mod 512 = 0, ResourceStringReader.GetResourceString(-2003450609))

            ' sector counts 512-byte units regardless of Info.BytesPerSector. Sector 8,388,608
            ' gives position 4,294,967,296, split into a low part of 0 and a high part of 1. A
            ' negative sector makes CUInt throw OverflowException.
            Dim position As Long = sector * 512L
            Dim lowPart As UInteger = CUInt(position Mod 4294967296L)
            Dim highPart As UInteger = CUInt(position \ 4294967296L)

            Dim newLowPart As UInteger = NativeMethods.SetFilePointer(Handle, lowPart, highPart, SmartTest.NativeMethods.MoveMethod.FileBegin)
            ' The seek counts as successful only when the low part returned by SetFilePointer
            ' equals the requested one and highPart equals the high half of position.
            If newLowPart <> lowPart Then
                Return False
            End If
            If highPart <> position \ 4294967296L Then
                Return False
            End If

            Dim length As Integer = data.Length
            ' The buffer is reallocated only when it is too small and is never shrunk, so a later
            ' smaller write reuses it.
            If mWriteBufferSize < length Then
                If mWriteBufferSize > 0 Then
                    Marshal.FreeHGlobal(mWriteBuffer)
                End If
                mWriteBuffer = Marshal.AllocHGlobal(length)
                mWriteBufferSize = length
            End If

            Dim written As Integer = 0
            ' Only the first length bytes of the buffer are filled and written.
            Marshal.Copy(data, 0, mWriteBuffer, length)

            If Not NativeMethods.WriteFile(Handle, mWriteBuffer, length, written, IntPtr.Zero) Then
                Return False
            End If

            ' A short write counts as failure, but the bytes that were written remain on disk.
            If written <> length Then
                Return False
            End If

            Return True

        End Function

        <StructLayout(LayoutKind.Sequential, Pack:=8)>
        Friend NotInheritable Class DeviceSizeInfo
            ''' <summary>
            ''' Marshaled as two zero 64-bit values, 16 bytes in all, which form the input of the
            ''' descriptor request.
            ''' </summary>
            Private mQuery As Long
            Private mParameters As Long
        End Class

        <StructLayout(LayoutKind.Explicit, Pack:=1)>
        Friend NotInheritable Class AtaPassThroughBuffer
            ''' <summary>
            ''' Length is at byte 0 and the register bytes at 4 to 15. Words at byte 32 makes the
            ''' buffer 544 bytes, the size that Marshal.SizeOf passes for each command.
            ''' </summary>
            <FieldOffset(0)> Friend Length As UInteger
            <FieldOffset(4)> Friend Protocol As Byte
            <FieldOffset(5)> Friend Flags As Byte
            <FieldOffset(6)> Friend Command As Byte
            <FieldOffset(7)> Friend Device As Byte
            <FieldOffset(8)> Friend Feature As Byte
            <FieldOffset(9)> Friend SectorCount As Byte
            <FieldOffset(10)> Friend LbaLow As Byte
            <FieldOffset(11)> Friend LbaMid As Byte
            <FieldOffset(12)> Friend LbaHigh As Byte
            <FieldOffset(13)> Friend Control As Byte
            <FieldOffset(14)> Friend Reserved As Byte
            <FieldOffset(15)> Friend Extra As Byte
            <FieldOffset(16)> Friend LbaValue As ULong
            <FieldOffset(24)> Friend Timeout As ULong
            <FieldOffset(32), MarshalAs(UnmanagedType.ByValArray, SizeConst:=256, ArraySubType:=UnmanagedType.U2)>
            Friend Words(255) As UShort
        End Class

        <StructLayout(LayoutKind.Explicit, Pack:=1)>
        Friend NotInheritable Class CapacityInfo
            ''' <summary>
            ''' Only SectorSize, at byte 20, is read; the fields before it give the 24-byte layout
            ''' that the output is copied into.
            ''' </summary>
            <FieldOffset(0)> Private Cylinders As ULong
            <FieldOffset(8)> Private MediaType As UInteger
            <FieldOffset(12)> Private TracksPerCylinder As UInteger
            <FieldOffset(16)> Private SectorsPerTrack As UInteger
            <FieldOffset(20)> Friend SectorSize As UInteger
        End Class

        <StructLayout(LayoutKind.Explicit, Pack:=1)>
        Friend NotInheritable Class VersionInfo
            ''' <summary>
            ''' The four bytes after the signature supply the four format arguments of Version.
            ''' </summary>
            <FieldOffset(0)> Friend Signature As UInteger
            <FieldOffset(4)> Friend Major As Byte
            <FieldOffset(5)> Friend Minor As Byte
            <FieldOffset(6)> Friend Build As Byte
            <FieldOffset(7)> Friend Revision As Byte
        End Class

        <StructLayout(LayoutKind.Explicit, Pack:=1)>
        Friend NotInheritable Class IdentifyInfo
            ''' <summary>
            ''' The fields at bytes 12 to 24 are offsets from the start of this structure, which is
            ''' why callers subtract 32 to index Text.
            ''' </summary>
            <FieldOffset(0)> Friend ConfigWord As Integer
            <FieldOffset(4)> Friend ReservedWord As Integer
            <FieldOffset(8)> Friend Checksum As Byte
            <FieldOffset(9)> Friend Flags As Byte
            <FieldOffset(10)> Friend IsRemovable As Boolean
            <FieldOffset(11)> Friend IsLocked As Boolean
            <FieldOffset(12)> Friend PayloadOffset As UInteger
            <FieldOffset(16)> Friend ModelOffset As UInteger
            <FieldOffset(20)> Friend RevisionOffset As UInteger
            <FieldOffset(24)> Friend SerialOffset As UInteger
            <FieldOffset(28)> Friend Spare As Byte
            ''' <summary>
            ''' Text is marshaled one byte per Char over 1025 bytes starting at byte 32.
            ''' </summary>
            <FieldOffset(32), MarshalAs(UnmanagedType.ByValArray, SizeConst:=1025, ArraySubType:=UnmanagedType.U1)>
            Friend Text(1024) As Char
        End Class

        <StructLayout(LayoutKind.Explicit, Pack:=1)>
        Friend NotInheritable Class IdentifyWords
            ''' <summary>
            ''' A 16-byte header comes before the 256 words, making 528 bytes in all; only Words is
            ''' used.
            ''' </summary>
            <FieldOffset(0)> Friend Header As UInteger
            <FieldOffset(4)> Friend Status As Byte
            <FieldOffset(5)> Friend [Error] As Byte
            <FieldOffset(6)> Friend Count As UShort
            <FieldOffset(8)> Friend Tag As ULong
            <FieldOffset(16), MarshalAs(UnmanagedType.ByValArray, SizeConst:=256, ArraySubType:=UnmanagedType.U2)>
            Friend Words(255) As UShort
        End Class

    End Class

    ' One entry of the SMART attribute table
    <StructLayout(LayoutKind.Explicit, Pack:=1)>
    Private NotInheritable Class SmartAttributeEntry
        ''' <summary>
        ''' The 12-byte layout mirrors one table entry. The constructor fills the fields by hand
        ''' from a byte array rather than by marshaling.
        ''' </summary>
        <FieldOffset(0)> Friend Id As Byte
        <FieldOffset(1)> Friend Flags As UShort
        <FieldOffset(3)> Friend Current As Byte
        <FieldOffset(4)> Friend Worst As Byte
        <FieldOffset(5)> Private mRawLow As UInteger
        <FieldOffset(9)> Private mRawHigh As UShort
        <FieldOffset(11)> Private mReserved As Byte

        Public Sub New(ByVal buffer As Byte(), ByVal offset As Integer)
            Id = buffer(offset + 0)
            ' BitConverter uses the machine's byte order, so the multi-byte fields are read as
            ' little-endian only on little-endian hosts.
            Flags = BitConverter.ToUInt16(buffer, offset + 1)
            Current = buffer(offset + 3)
            Worst = buffer(offset + 4)
            mRawLow = BitConverter.ToUInt32(buffer, offset + 5)
            mRawHigh = BitConverter.ToUInt16(buffer, offset + 9)
        End Sub

        Friend Function GetRawValue() As ULong
            ' The raw value is 48 bits: the low 32 bits plus the high 16 bits shifted up by 32. It
            ' is computed in Double, which is exact at this width; low 5 and high 1 give
            ' 4,294,967,301.
            Return CULng(mRawLow + mRawHigh * 4294967296.0)
        End Function
    End Class

End Module
