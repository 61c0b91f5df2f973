Imports System.Runtime.InteropServices

Partial Module NativeMethods

    ''' <summary>
    ''' SetLastError:=True lets Marshal.GetLastWin32Error read the failure code afterwards.
    ''' DetectSize depends on this after GetFileSize.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateFileW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function CreateFileW(ByVal fileName As String, ByVal desiredAccess As Integer, ByVal shareMode As Integer, ByVal securityAttributes As IntPtr, ByVal creationDisposition As Integer, ByVal flagsAndAttributes As Integer, ByVal templateFile As IntPtr) As UInteger
    End Function

    ''' <summary>
    ''' The file handle comes in as UInteger, the type CreateFileW returns, so it can be passed
    ''' straight through. The mapping handle comes back as IntPtr, the type that MapViewOfFile
    ''' expects.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateFileMappingW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function CreateFileMappingW(ByVal file As UInteger, ByVal attributes As IntPtr, ByVal protect As FileMappingProtection, ByVal maximumSizeHigh As UInteger, ByVal maximumSizeLow As UInteger, ByVal name As String) As IntPtr
    End Function

    ''' <summary>
    ''' These Declare forms do not set SetLastError, so a failure code cannot be read reliably after
    ''' them.
    ''' </summary>
    Public Declare Function MapViewOfFile Lib "kernel32" (ByVal fileMappingObject As IntPtr, ByVal desiredAccess As UInteger, ByVal fileOffsetHigh As UInteger, ByVal fileOffsetLow As UInteger, ByVal numberOfBytesToMap As UInteger) As IntPtr

    ''' <summary>
    ''' baseAddress must be the exact IntPtr that MapViewOfFile returned for the view being
    ''' released, not an address inside the view.
    ''' </summary>
    Public Declare Function UnmapViewOfFile Lib "kernel32.dll" (ByVal baseAddress As IntPtr) As Boolean

    ''' <summary>
    ''' Opens a mapping that already exists under this name rather than creating one; the result is
    ''' IntPtr.Zero on failure, and SetLastError lets the cause be read.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="OpenFileMappingW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function OpenFileMappingW(ByVal desiredAccess As Integer, ByVal inheritHandle As Boolean, ByVal name As String) As IntPtr
    End Function

    ''' <summary>
    ''' On failure the native call returns all bits set, which in a UInteger is UInteger.MaxValue,
    ''' so callers compare against that value rather than -1.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetFileAttributesW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function GetFileAttributesW(ByVal fileName As String) As UInteger
    End Function

    ''' <summary>
    ''' No SetLastError here, so callers go by the Boolean result alone.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="QueryPerformanceCounter")>
    Friend Function QueryPerformanceCounter(ByRef performanceCount As ULong) As Boolean
    End Function

    ''' <summary>
    ''' Elapsed seconds are the difference of two QueryPerformanceCounter readings divided by this
    ''' frequency: 3,000,000 counts at 10,000,000 per second is 0.3 seconds.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="QueryPerformanceFrequency")>
    Friend Function QueryPerformanceFrequency(ByRef frequency As ULong) As Boolean
    End Function

    ''' <summary>
    ''' Takes UInteger to match the handles CreateFileW returns; service handles are closed through
    ''' CloseServiceHandle instead.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)>
    Friend Function CloseHandle(ByVal handle As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' numberOfBytesRead receives the count actually read. Passing IntPtr.Zero for overlapped makes
    ''' the call synchronous.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="ReadFile", SetLastError:=True)>
    Friend Function ReadFile(ByVal file As UInteger, ByVal buffer As IntPtr, ByVal numberOfBytesToRead As Integer, ByRef numberOfBytesRead As Integer, ByVal overlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' buffer is a raw pointer, so the memory behind it must stay fixed in place until the call
    ''' returns; numberOfBytesWritten receives the count actually written.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WriteFile", SetLastError:=True)>
    Friend Function WriteFile(ByVal file As UInteger, ByVal buffer As IntPtr, ByVal numberOfBytesToWrite As Integer, ByRef numberOfBytesWritten As Integer, ByVal overlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The result is the low 32 bits of the size and fileSizeHigh receives the high part, so the
    ''' size is high * 4,294,967,296 + low; high 1 and low 0 give 4,294,967,296 bytes.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetFileSize", SetLastError:=True)>
    Friend Function GetFileSize(ByVal file As UInteger, ByRef fileSizeHigh As IntPtr) As UInteger
    End Function

    ''' <summary>
    ''' distanceToMoveHigh is ByRef. It carries the high 32 bits in and receives the high part of
    ''' the new position.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="SetFilePointer", SetLastError:=True)>
    Friend Function SetFilePointer(ByVal file As UInteger, ByVal distanceToMove As UInteger, ByRef distanceToMoveHigh As UInteger, ByVal method As MoveMethod) As UInteger
    End Function

    ''' <summary>
    ''' Returns False on failure, for example when the directory already exists; the code then comes
    ''' from Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateDirectoryW", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function CreateDirectoryW(ByVal pathName As String, ByVal securityAttributes As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' inBufferSize and outBufferSize are byte counts for unmanaged memory the caller owns;
    ''' bytesReturned receives how many bytes of outBuffer were filled.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="DeviceIoControl", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True)>
    Friend Function DeviceIoControl(ByVal device As UInteger, ByVal ioControlCode As Integer, ByVal inBuffer As IntPtr, ByVal inBufferSize As Integer, ByVal outBuffer As IntPtr, ByVal outBufferSize As Integer, ByRef bytesReturned As Integer, ByVal overlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The name buffers are caller-allocated pointers whose sizes are given in characters.
    ''' rootPathName needs a trailing backslash, as in a drive root.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetVolumeInformationW", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True)>
    Friend Function GetVolumeInformationW(ByVal rootPathName As String, ByVal volumeNameBuffer As IntPtr, ByVal volumeNameSize As UInteger, ByRef volumeSerialNumber As UInteger, ByRef maximumComponentLength As UInteger, ByRef fileSystemFlags As UInteger, ByVal fileSystemNameBuffer As IntPtr, ByVal fileSystemNameSize As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Declare without Unicode marshals the drive string as ANSI, which the A entry point expects.
    ''' </summary>
    Friend Declare Function GetDriveTypeA Lib "kernel32" (ByVal drive As String) As Integer

    ''' <summary>
    ''' Closes handles from OpenSCManagerW, OpenServiceW and CreateServiceW, not file handles.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="CloseServiceHandle", SetLastError:=True)>
    Friend Function CloseServiceHandle(ByVal serviceHandle As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Returns 0 on failure. The IntPtr parameters take IntPtr.Zero for none; a zero
    ''' serviceStartName runs the service under the LocalSystem account.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="CreateServiceW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function CreateServiceW(ByVal scManager As IntPtr, ByVal serviceName As String, ByVal displayName As String, ByVal desiredAccess As Integer, ByVal serviceType As Integer, ByVal startType As Integer, ByVal errorControl As Integer, ByVal binaryPathName As String, ByVal loadOrderGroup As IntPtr, ByVal tagId As Integer, ByVal dependencies As IntPtr, ByVal serviceStartName As IntPtr, ByVal password As IntPtr) As UInteger
    End Function

    ''' <summary>
    ''' Takes an IntPtr, while OpenServiceW returns UInteger, so the handle is converted. The
    ''' service is only marked for deletion until every handle to it is closed.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="DeleteService", SetLastError:=True)>
    Friend Function DeleteService(ByVal service As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' scManager is IntPtr although OpenSCManagerW returns UInteger; the result is 0 on failure.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="OpenServiceW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function OpenServiceW(ByVal scManager As IntPtr, ByVal serviceName As String, ByVal desiredAccess As Integer) As UInteger
    End Function

    ''' <summary>
    ''' IntPtr.Zero for machineName and databaseName selects the local machine and its active
    ''' service database.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="OpenSCManagerW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function OpenSCManagerW(ByVal machineName As IntPtr, ByVal databaseName As IntPtr, ByVal desiredAccess As Integer) As UInteger
    End Function

    ''' <summary>
    ''' A count of 0 with IntPtr.Zero passes no arguments. Success only means the start was begun,
    ''' so QueryServiceStatus can follow CurrentState afterwards.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="StartServiceW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function StartServiceW(ByVal service As UInteger, ByVal numServiceArgs As UInteger, ByVal serviceArgVectors As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The control code enum comes from SmartTest.NativeMethods; status receives the latest status
    ''' the service reported.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="ControlService", SetLastError:=True)>
    Friend Function ControlService(ByVal service As UInteger, ByVal control As SmartTest.NativeMethods.ServiceControl, ByRef status As ServiceStatus) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="QueryServiceStatus", SetLastError:=True)>
    Friend Function QueryServiceStatus(ByVal service As UInteger, ByRef status As ServiceStatus) As Boolean
    End Function

    ''' <summary>
    ''' Seven 32-bit fields at 4-byte steps, matching the native service status record that
    ''' ControlService and QueryServiceStatus fill.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Friend Structure ServiceStatus
        ''' <summary>
        ''' A bit mask of service type flags, held as a signed Integer, so a value with the top bit
        ''' set reads as negative.
        ''' </summary>
        <FieldOffset(0)>
        Public ServiceType As Integer
        <FieldOffset(4)>
        Public CurrentState As Integer
        ''' <summary>
        ''' A bit mask of the control codes the service currently accepts.
        ''' </summary>
        <FieldOffset(8)>
        Public ControlsAccepted As Integer
        <FieldOffset(12)>
        Public Win32ExitCode As Integer
        ''' <summary>
        ''' Meaningful only when Win32ExitCode reports a service-specific error.
        ''' </summary>
        <FieldOffset(16)>
        Public ServiceSpecificExitCode As Integer
        ''' <summary>
        ''' Rises during a pending start, stop or pause to show progress.
        ''' </summary>
        <FieldOffset(20)>
        Public CheckPoint As Integer
        ''' <summary>
        ''' Milliseconds expected before CheckPoint or CurrentState next changes.
        ''' </summary>
        <FieldOffset(24)>
        Public WaitHint As Integer
    End Structure

End Module
