''' <summary>
''' Opens the log first so a failure creating the named mutex can be logged, then creates the disk
''' IPC channel and mutex. Shutdown closes the log last.
''' </summary>
Module SingleInstance

    Private lMutex As System.Threading.Mutex
    Private lCreatedNew As Boolean

    Friend Sub Initialize()
        DebugLog.OpenLogFile()
        Try
            lMutex = New System.Threading.Mutex(True, ResourceStrings.LookupString(-1790321397), lCreatedNew)
        Catch ex As Exception
            DebugLog.LogException(ex)
        End Try
        DiskIpcModule.CreateChannel()
        DiskIpcModule.CreateMutex()
        LicenseManager.hq()
    End Sub

    Friend Sub Shutdown()
        LicenseManager.Reserved()
        DebugLog.CloseLogFile()
    End Sub

End Module
