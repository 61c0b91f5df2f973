''' <summary>
''' The Windows service that Launcher.Main runs: it monitors the disks while it runs.
''' </summary>
Friend NotInheritable Class MonitorService
    Inherits System.ServiceProcess.ServiceBase

    Public Sub New()
        ServiceName = "SmartService"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Launcher.StartMonitoring()
    End Sub

    Protected Overrides Sub OnStop()
        Launcher.StopMonitoring()
    End Sub

End Class
