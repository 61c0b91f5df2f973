' Declares the Windows API calls the program makes into kernel32 and advapi32 for raw file and
' device I/O, memory-mapped files, volume and drive queries, the high-resolution timer and service
' control. File handles come back from CreateFileW as UInteger and go into ReadFile, WriteFile,
' GetFileSize, SetFilePointer, DeviceIoControl and CloseHandle as that same type, while mapping
' handles and views travel as IntPtr. A mapped view is reached by CreateFileW or OpenFileMappingW,
' then CreateFileMappingW, then MapViewOfFile, and is released with UnmapViewOfFile. Services
' follow OpenSCManagerW, then CreateServiceW or OpenServiceW, then start, control or query, then
' CloseServiceHandle.
Imports System.Runtime.InteropServices

Friend Module NativeMethods

    ' Page protection flags for file mappings
    Friend Enum FileMappingProtection As UInteger
        ''' <summary>
        ''' The values are the Win32 PAGE_* constants, so they pass straight through as flProtect.
        ''' </summary>
        PageReadOnly = &H2
        PageReadWrite = &H4
        PageWriteCopy = &H8
        PageExecuteRead = &H20
        PageExecuteReadWrite = &H40
    End Enum

    Friend Enum MoveMethod As UInteger
        ''' <summary>
        ''' These match FILE_BEGIN, FILE_CURRENT and FILE_END, the origin SetFilePointer measures
        ''' from.
        ''' </summary>
        FileBegin = 0
        FileCurrent = 1
        FileEnd = 2
    End Enum

    Friend Enum ServiceControl As Integer
        ''' <summary>
        ''' These equal the SERVICE_CONTROL_* codes that ControlService sends to a running service.
        ''' </summary>
        [Stop] = 1
        Pause = 2
        [Continue] = 3
        Interrogate = 4
        Shutdown = 5
    End Enum

    ''' <summary>
    ''' Seven 4-byte fields at offsets 0 to 24 give the 28-byte SERVICE_STATUS block that
    ''' ControlService and QueryServiceStatus fill in.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Friend Structure ServiceStatus
        <FieldOffset(0)> Public ServiceType As Integer
        <FieldOffset(4)> Public CurrentState As Integer
        <FieldOffset(8)> Public ControlsAccepted As Integer
        <FieldOffset(12)> Public Win32ExitCode As Integer
        <FieldOffset(16)> Public ServiceSpecificExitCode As Integer
        <FieldOffset(20)> Public CheckPoint As Integer
        <FieldOffset(24)> Public WaitHint As Integer
    End Structure

    ''' <summary>
    ''' A failed open returns INVALID_HANDLE_VALUE, which reads as &amp;HFFFFFFFF in this unsigned
    ''' return type.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateFileW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function CreateFileW(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As UInteger
    End Function

    ''' <summary>
    ''' The maximum size is split into two 32-bit halves; passing zero for both sizes the mapping to
    ''' the file's current length.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateFileMappingW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function CreateFileMappingW(ByVal hFile As UInteger, ByVal lpAttributes As IntPtr, ByVal flProtect As FileMappingProtection, ByVal dwMaximumSizeHigh As UInteger, ByVal dwMaximumSizeLow As UInteger, ByVal lpName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Passing zero for the byte count maps from the given offset to the end of the mapping.
    ''' </summary>
    Public Declare Function MapViewOfFile Lib "kernel32" (ByVal hFileMappingObject As IntPtr, ByVal dwDesiredAccess As UInteger, ByVal dwFileOffsetHigh As UInteger, ByVal dwFileOffsetLow As UInteger, ByVal dwNumberOfBytesToMap As UInteger) As IntPtr

    Public Declare Function UnmapViewOfFile Lib "kernel32.dll" (ByVal lpBaseAddress As IntPtr) As Boolean

    ''' <summary>
    ''' The mapping is found by its name, and a failed lookup returns IntPtr.Zero.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="OpenFileMappingW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function OpenFileMappingW(ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Boolean, ByVal lpName As String) As IntPtr
    End Function

    ''' <summary>
    ''' A missing or unreachable path returns INVALID_FILE_ATTRIBUTES, &amp;HFFFFFFFF, instead of a
    ''' flag set.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetFileAttributesW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function GetFileAttributesW(ByVal lpFileName As String) As UInteger
    End Function

    ''' <summary>
    ''' The tick count means nothing alone, so divide the difference between two readings by
    ''' QueryPerformanceFrequency: 25,000,000 ticks at 10,000,000 per second is 2.5 seconds.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="QueryPerformanceCounter")>
    Friend Function QueryPerformanceCounter(ByRef lpPerformanceCount As ULong) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="QueryPerformanceFrequency")>
    Friend Function QueryPerformanceFrequency(ByRef lpFrequency As ULong) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)>
    Friend Function CloseHandle(ByVal hObject As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' The buffer is unmanaged memory the caller allocates, and the count actually read comes back
    ''' ByRef, which can be smaller than requested near the end of the file.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="ReadFile", SetLastError:=True)>
    Friend Function ReadFile(ByVal hFile As UInteger, ByVal lpBuffer As IntPtr, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WriteFile", SetLastError:=True)>
    Friend Function WriteFile(ByVal hFile As UInteger, ByVal lpBuffer As IntPtr, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Only the low 32 bits are returned and the high part is written back, so a 5 GiB file
    ''' (&amp;H140000000) gives &amp;H40000000 with a high part of 1.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetFileSize", SetLastError:=True)>
    Friend Function GetFileSize(ByVal hFile As UInteger, ByRef lpFileSizeHigh As IntPtr) As UInteger
    End Function

    ''' <summary>
    ''' The offset is split the same way: &amp;H100000010 goes in as low &amp;H10 and high 1, and
    ''' the new position's high half is written back into the ByRef argument.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="SetFilePointer", SetLastError:=True)>
    Friend Function SetFilePointer(ByVal hFile As UInteger, ByVal lDistanceToMove As UInteger, ByRef lpDistanceToMoveHigh As UInteger, ByVal dwMoveMethod As MoveMethod) As UInteger
    End Function

    Friend Declare Unicode Function CreateDirectoryW Lib "kernel32.dll" (ByVal lpPathName As String, ByVal lpSecurityAttributes As IntPtr) As Boolean

    ''' <summary>
    ''' Both buffers are raw pointers, and lpBytesReturned reports how much of the output buffer the
    ''' driver filled.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="DeviceIoControl", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True)>
    Friend Function DeviceIoControl(ByVal hDevice As UInteger, ByVal dwIoControlCode As Integer, ByVal lpInBuffer As IntPtr, ByVal nInBufferSize As Integer, ByVal lpOutBuffer As IntPtr, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The name buffers are unmanaged memory, and their sizes are counted in characters, not bytes.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetVolumeInformationW", ExactSpelling:=True, CharSet:=CharSet.Auto, SetLastError:=True)>
    Friend Function GetVolumeInformationW(ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As IntPtr, ByVal nVolumeNameSize As UInteger, ByRef lpVolumeSerialNumber As UInteger, ByRef lpMaximumComponentLength As UInteger, ByRef lpFileSystemFlags As UInteger, ByVal lpFileSystemNameBuffer As IntPtr, ByVal nFileSystemNameSize As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Takes a root path such as a drive letter with a trailing backslash, and returns a numeric
    ''' drive type code.
    ''' </summary>
    Friend Declare Ansi Function GetDriveTypeA Lib "kernel32" (ByVal nDrive As String) As Integer

    <DllImport("advapi32.dll", EntryPoint:="CloseServiceHandle", SetLastError:=True)>
    Friend Function CloseServiceHandle(ByVal hSCObject As UInteger) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="CreateServiceW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function CreateServiceW(ByVal hSCManager As IntPtr, ByVal lpServiceName As String, ByVal lpDisplayName As String, ByVal dwDesiredAccess As Integer, ByVal dwServiceType As Integer, ByVal dwStartType As Integer, ByVal dwErrorControl As Integer, ByVal lpBinaryPathName As String, ByVal lpLoadOrderGroup As IntPtr, ByVal lpdwTagId As Integer, ByVal lpDependencies As IntPtr, ByVal lpServiceStartName As IntPtr, ByVal lpPassword As IntPtr) As UInteger
    End Function

    <DllImport("advapi32.dll", EntryPoint:="DeleteService", SetLastError:=True)>
    Friend Function DeleteService(ByVal hService As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="OpenServiceW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function OpenServiceW(ByVal hSCManager As IntPtr, ByVal lpServiceName As String, ByVal dwDesiredAccess As Integer) As UInteger
    End Function

    <DllImport("advapi32.dll", EntryPoint:="OpenSCManagerW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function OpenSCManagerW(ByVal lpMachineName As IntPtr, ByVal lpDatabaseName As IntPtr, ByVal dwDesiredAccess As Integer) As UInteger
    End Function

    <DllImport("advapi32.dll", EntryPoint:="StartServiceW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Function StartServiceW(ByVal hService As UInteger, ByVal dwNumServiceArgs As UInteger, ByVal lpServiceArgVectors As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="ControlService", SetLastError:=True)>
    Friend Function ControlService(ByVal hService As UInteger, ByVal dwControl As ServiceControl, ByRef lpServiceStatus As ServiceStatus) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="QueryServiceStatus", SetLastError:=True)>
    Friend Function QueryServiceStatus(ByVal hService As UInteger, ByRef lpServiceStatus As ServiceStatus) As Boolean
    End Function

End Module
