' Runs as either a Windows service installer or the service itself, and while monitoring it
' publishes disk SMART data to other processes through a named shared memory section. Main picks
' the mode: interactive runs install or uninstall the service through the Service Control Manager,
' while non-interactive runs host MonitorService. StartMonitoring starts a five-second timer whose
' handler reads disks 0 to 10 at most once a minute and passes the list to
' WriteDiskDescriptionList. That method writes a length-prefixed UTF-16 copy of the list into the
' mapping while holding the DiskIpcModule lock, which StartMonitoring creates on its first call.
Imports Microsoft.Win32.SafeHandles
Imports System.ServiceProcess
Imports System.Globalization.NumberStyles
Imports Microsoft.Win32

Module Launcher
    ''' <summary>
    ''' Used only to apply the access control list to the new file mapping handle; the value 4
    ''' passed below is DACL_SECURITY_INFORMATION.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute( _
        "advapi32.dll", EntryPoint:="SetKernelObjectSecurity", _
        SetLastError:=True)> _
    Friend Function SetKernelObjectSecurity( _
        ByVal hHandle As UInteger, ByVal SecurityInformation As UInteger, _
        ByVal pSecurityDescriptor As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Handle of the current shared memory section; 0 means none has been created yet.
    ''' </summary>
    Dim m_hFileMappingObject As UInteger = 0UI
    Dim m_fmos_start As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Byte size of the current mapping, including the 4-byte prefix; a new block of a different
    ''' size makes WriteDiskDescriptionList drop this mapping and build a new one.
    ''' </summary>
    Dim m_fmos_length As UInteger = 0UI
    Dim UpdateTmr As New System.Timers.Timer()
    Private Sub WriteDiskDescriptionList(ByVal x As DiskIpcModule.DiskDescriptionList)
        Logger.Trace_Enter("WriteDiskDescriptionList")
        If x Is Nothing Then
            Logger.Trace_Enter("x is Nothing")
            Return
        End If

        Dim text As String = String.Empty
        Try : text = x.ToString() : Catch e As Exception
            Logger.Trace_Exception(e)
            Exit Sub
        End Try
        Logger.Trace("text.Length   :{0}", text.Length)

        Dim encoding As System.Text.Encoding = _
            New System.Text.UnicodeEncoding(False, True, True)
        Dim encoded_text() As Byte

        Try : encoded_text = encoding.GetBytes(text) : Catch e As Exception
            Logger.Trace_Exception(e)
            Exit Sub
        End Try

        ' The block is a 4-byte length in the machine's byte order followed by the text bytes, so
        ' "AB" (4 bytes of UTF-16LE) gives an 8-byte block starting 04 00 00 00.
        Dim ipc_text(encoded_text.Length + 4 - 1) As Byte
        Array.Copy(BitConverter.GetBytes(CUInt(encoded_text.Length)), ipc_text, 4)
        Array.Copy(encoded_text, 0, ipc_text, 4, encoded_text.Length)
        Logger.Trace("encoded_text.Length   :{0}", encoded_text.Length)

        DiskIpcModule.AcquireLock()
        Logger.Trace_Enter("accquire mutex")
        Try
            ' The mapping is rebuilt only when the size changes; a block of the same size
            ' overwrites the existing view in place.
            If m_fmos_length <> ipc_text.Length Then
                Logger.Trace_Enter("delete old objects")
                If m_fmos_start <> IntPtr.Zero Then _
                    NativeMethods.UnmapViewOfFile(m_fmos_start)
                If m_hFileMappingObject <> 0UI Then _
                    NativeMethods.CloseHandle(m_hFileMappingObject)

                ' Grants generic all access only to LocalSystem (S-1-5-18) and the built-in
                ' Administrators group (S-1-5-32-544).
                Dim dacl As New System.Security.AccessControl.RawSecurityDescriptor( _
                    "D:" _
                                + "(A;;GA;;;S-1-5-18)" _
                                + "(A;;GA;;;S-1-5-32-544)")
                Dim dacl_bin_form(dacl.BinaryLength - 1) As Byte
                dacl.GetBinaryForm(dacl_bin_form, 0)
                Dim descriptorPointer As IntPtr = _
                    System.Runtime.InteropServices.Marshal.AllocHGlobal( _
                        dacl_bin_form.Length)
                System.Runtime.InteropServices.Marshal.Copy(dacl_bin_form, 0, _
                    descriptorPointer, dacl_bin_form.Length)
                Try
                    ' An all-ones file handle makes Win32 back the section with the paging file
                    ' rather than a disk file, and the name "ipc_textString" is how other
                    ' processes find it.
                    m_hFileMappingObject = CUInt(CInt(NativeMethods.CreateFileMappingW(UInt32.MaxValue, _
                        IntPtr.Zero, _
                        SmartTest.NativeMethods.FileMappingProtection.PageExecuteReadWrite, 0UI, _
                        CUInt(ipc_text.Length), "ipc_textString")))
                    Diagnostics.Trace.Assert(m_hFileMappingObject <> 0UI _
                                             , System.Runtime.InteropServices.Marshal.GetLastWin32Error())
                    SetKernelObjectSecurity( _
                        m_hFileMappingObject, 4, _
                        descriptorPointer)

                    ' The view is mapped after the access control list is applied, and the
                    ' recorded length is updated only after both steps.
                    m_fmos_start = NativeMethods.MapViewOfFile(CType(m_hFileMappingObject, IntPtr), 31UI, 0UI, 0UI, 0UI)
                    Diagnostics.Trace.Assert(m_fmos_start <> 0)
                    m_fmos_length = CUInt(ipc_text.Length)
                Finally
                    ' The descriptor buffer is only needed during SetKernelObjectSecurity, so it
                    ' is freed whether or not the mapping calls succeeded.
                    System.Runtime.InteropServices.Marshal.FreeHGlobal(descriptorPointer)
                End Try
            End If

            Logger.Trace_Enter("Copy Shared Memory")
            ' Each byte is written while the lock is still held, so a reader that takes the same
            ' lock never sees a half-written block.
            For i As Integer = 0 To ipc_text.Length - 1
                System.Runtime.InteropServices.Marshal.WriteByte( _
                    m_fmos_start, i, ipc_text(i))
            Next
        Finally
            DiskIpcModule.ReleaseLock()
        End Try
        Logger.Trace_Enter("WriteDiskDescriptionList exit")
    End Sub
    Private Sub InstallService()
        ' Removes any earlier installation first; errors are swallowed because the service may not
        ' exist yet.
        Try : UninstallService() : Catch
        End Try
        ' SC_MANAGER_ALL_ACCESS
        Dim ScMngr As UInteger = NativeMethods.OpenSCManagerW(IntPtr.Zero, IntPtr.Zero, _
                                              &HF003F)
        If ScMngr = 0UI Then
            Throw New Exception( _
                "\abort: OpenSCManger Failed with error :" + _
                System.Runtime.InteropServices.Marshal.GetLastWin32Error().ToString())
        End If

        Try
            Dim svc_path As String = Application.ExecutablePath
            ' The path is quoted when it contains spaces so the Service Control Manager does not
            ' split it into a program and arguments.
            If svc_path.Contains(" ") Then _
                svc_path = """" & svc_path & """"

            ' SERVICE_ALL_ACCESS, SERVICE_WIN32_OWN_PROCESS, SERVICE_AUTO_START, SERVICE_ERROR_NORMAL
            Dim sc As UInteger = NativeMethods.CreateServiceW( _
                CType(ScMngr, IntPtr), _
                "SmartService", _
                "Smart Service", _
                &HF01FF, _
                &H10, _
                2, _
                1, _
                svc_path, _
                IntPtr.Zero, _
                0, _
                IntPtr.Zero, _
                IntPtr.Zero, _
                IntPtr.Zero)

            If sc = 0UI Then
                Throw New Exception( _
                    "\abort: CreateService Failed with error :" + _
                    System.Runtime.InteropServices.Marshal.GetLastWin32Error().ToString() _
                    )
            End If

            ' The service is started right after creation; the service handle is closed even if
            ' starting fails, and the manager handle is closed by the outer Finally.
            Try
                If Not NativeMethods.StartServiceW(sc, _
                                 0UI, _
                                IntPtr.Zero) Then
                    Throw New Exception( _
                    "\abort: StartService failed with error :" + _
                     System.Runtime.InteropServices.Marshal.GetLastWin32Error().ToString() _
                        )
                End If
            Finally
                NativeMethods.CloseServiceHandle(sc)
            End Try
        Finally
            NativeMethods.CloseServiceHandle(ScMngr)
        End Try
    End Sub
    Private Sub UninstallService()
        ' SC_MANAGER_ALL_ACCESS
        Dim ScMngr As UInteger = NativeMethods.OpenSCManagerW(IntPtr.Zero, IntPtr.Zero, _
             &HF003F)
        If ScMngr = 0UI Then
            Throw New Exception( _
                "\abort: OpenSCManger Failed with error :" + _
                System.Runtime.InteropServices.Marshal.GetLastWin32Error().ToString())
        End If

        Dim ssp As New NativeMethods.ServiceStatus
        Dim sc As UInteger
        Try
            ' SERVICE_ALL_ACCESS
            sc = NativeMethods.OpenServiceW( _
                CType(ScMngr, IntPtr), _
                "SmartService", _
                &HF01FF)

            ' A service that isn't installed counts as already removed; the outer Finally still
            ' closes the manager handle.
            If sc = 0UI Then Return

            Try
                NativeMethods.ControlService(sc, SmartTest.NativeMethods.ServiceControl.Stop, ssp)

                ' Polls once a second, so the service gets about ten seconds to reach the stopped
                ' state before uninstall gives up.
                For i As Integer = 1 To 10
                    System.Threading.Thread.Sleep(1000)
                    NativeMethods.QueryServiceStatus(sc, ssp)

                    ' SERVICE_STOPPED
                    If ssp.CurrentState = 1 Then Exit For
                Next

                If ssp.CurrentState <> 1 Then _
                    Throw New Exception( _
                    "\abort: StopService failed with error :" + _
                    System.Runtime.InteropServices.Marshal.GetLastWin32Error().ToString())

                ' Deletion is attempted only after the stop is confirmed.
                If Not NativeMethods.DeleteService(CType(sc, IntPtr)) Then
                    Throw New Exception( _
                    "\abort: DeleteService failed with error :" + _
                    System.Runtime.InteropServices.Marshal.GetLastWin32Error().ToString())
                End If
            Finally
                NativeMethods.CloseServiceHandle(sc)
            End Try
        Finally
            NativeMethods.CloseServiceHandle(ScMngr)
        End Try
    End Sub
    <STAThread()> _
    Public Sub Main()
        CrashReporter.SetProductName("ServiceMain Session")
        CrashReporter.SetLogToFile(True)
        CrashReporter.SetApplicationVersion(BuildInfo.GetBuildNumber().ToString())
        DebugLog.OpenLogFile()
        UiHelpers.BeginWait()

        Logger.Trace_Enter("ServiceMain")
        ' Every command-line argument is checked, including the executable path in argv(0), so "-u
        ' -i" uninstalls and then installs again.
        If Environment.UserInteractive Then
            Logger.Trace_Enter("UserInteractive")
            Dim argv() As String = Environment.GetCommandLineArgs()
            For Each arg As String In argv
                arg = arg.ToLower
                Select Case arg
                    Case "/i", "-i", "install"
                        Logger.Trace_Enter("Installing Service")
                        InstallService()
                    Case "/u", "-u", "uninstall"
                        Logger.Trace_Enter("Uninstalling Service")
                        UninstallService()
                End Select
            Next arg
            Logger.Trace_Enter("UserInteractive exit")
        Else
            Logger.Trace_Enter("Running Service")
            ' If building MonitorService throws, the array stays Nothing; Run is still attempted
            ' and its exception is logged like any other.
            Dim ServicesToRun() As System.ServiceProcess.ServiceBase = Nothing
            Try
                ServicesToRun = New System.ServiceProcess.ServiceBase() _
                {New MonitorService}
            Catch e As Exception
                Logger.Trace_Exception(e)
            End Try

            Logger.Trace_Enter("Run")
            Try
                ServiceBase.Run(ServicesToRun)
            Catch e As Exception
                Logger.Trace_Exception(e)
            End Try
            Logger.Trace_Enter("Run exit")
        End If
        Logger.Trace_Enter("ServiceMain exit")
        UiHelpers.EndWait()
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Opens the physical disk by its Windows number and disposes it through Using even when a read
    ''' throws, so the caller sees the exception for a disk that cannot be opened.
    ''' </summary>
    Friend Function ReadDiskDescription(ByVal DiskNum As String) As DiskIpcModule.DiskDescription
        Using disk As SmartNative.PhysicalDisk = _
                        New SmartNative.PhysicalDisk(DiskNum)
            Dim d As New DiskIpcModule.DiskDescription
            d.Model = disk.GetInfo().Model
            d.Revision = disk.GetInfo().FirmwareRevision
            d.Serial = disk.GetInfo().SerialNumber
            d.Attributes = disk.ReadSmartAttributes()
            With d
                .DisplayName = "Disk Number Windows " + DiskNum + "; Connected via " _
                               + disk.GetListViewText() + ",Capacity in GB :" _
                               + BinaryHelpers.FormatGigabytes(disk.GetSizeInBytes())
            End With

            Return d
        End Using
    End Function
    ''' <summary>
    ''' Starts ten days in the past so the first timer tick passes the one-minute check and scans at
    ''' once.
    ''' </summary>
    Dim LastWriteDate As DateTime = Now.AddDays(-10)
    ''' <summary>
    ''' Timer ticks arrive every five seconds, but a full scan and write happen at most once per 60
    ''' seconds.
    ''' </summary>
    Private Sub UpdateTmr_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim current As DateTime = Now, elapsed As TimeSpan
        elapsed = current.Subtract(LastWriteDate)
        If elapsed.TotalSeconds < 60UI Then Return
        ' Ticks during the scan return above.
        LastWriteDate = current

        Dim list As New DiskIpcModule.DiskDescriptionList
        ' Tries disk numbers 0 through 10, eleven in all; a disk that is missing or fails to read
        ' is skipped silently, so the list holds only the disks that could be read.
        For i As Integer = 0 To 10
            Try
                list.Disks.Add(ReadDiskDescription(i.ToString()))
            Catch ex As Exception
            End Try
        Next
        ' Reset after the scan so the next 60-second window is counted from when the scan
        ' finished, not from when it began.
        LastWriteDate = Now
        list.Timestamp = Now
        WriteDiskDescriptionList(list)
    End Sub
    ''' <summary>
    ''' Ensures the mutex is created and the handler is attached only once, so stopping and starting
    ''' again does not run UpdateTmr_Elapsed twice per tick.
    ''' </summary>
    Dim firsttime As Boolean = True
    Friend Sub StartMonitoring()
        UpdateTmr.Interval = 5000UI
        If firsttime Then
            DiskIpcModule.CreateMutex()
            AddHandler UpdateTmr.Elapsed, AddressOf UpdateTmr_Elapsed
            firsttime = False
        End If
        UpdateTmr.Start()
    End Sub

    ''' <summary>
    ''' Only disables the timer; the shared memory section and the mutex stay in place for the next
    ''' StartMonitoring call.
    ''' </summary>
    Friend Sub StopMonitoring()
        UpdateTmr.Enabled = False
    End Sub
End Module
