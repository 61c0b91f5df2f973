''' <summary>
''' SmartService's log, handed on to SmartTest's DebugLog. A class with Shared members, so that its
''' Trace does not hide System.Diagnostics.Trace.
''' </summary>
Friend NotInheritable Class Logger

    Friend Shared Sub Log(ByVal text As String)
        DebugLog.LogMessage(text)
    End Sub

    Friend Shared Sub Message(ByVal text As String)
        DebugLog.LogMessage(text)
    End Sub

    Friend Shared Sub Enter(ByVal name As String)
        DebugLog.LogMessage(name)
    End Sub

    Friend Shared Sub Trace_Enter(ByVal name As String)
        DebugLog.LogMessage(name)
    End Sub

    Friend Shared Sub LogFormat(ByVal format As String, ByVal ParamArray args() As Object)
        DebugLog.LogMessage(String.Format(format, args))
    End Sub

    Friend Shared Sub Trace(ByVal format As String, ByVal ParamArray args() As Object)
        DebugLog.LogMessage(String.Format(format, args))
    End Sub

    Friend Shared Sub Write(ByVal format As String, ByVal p1 As Object, ByVal p2 As Object, ByVal p3 As Object, ByVal p4 As Object, ByVal p5 As Object, ByVal p6 As Object, ByVal p7 As Object, ByVal p8 As Object, ByVal p9 As Object)
        DebugLog.LogFormatted(format, p1, p2, p3, p4, p5, p6, p7, p8, p9)
    End Sub

    Friend Shared Sub LogException(ByVal ex As Exception)
        DebugLog.LogException(ex)
    End Sub

    Friend Shared Sub Trace_Exception(ByVal ex As Exception)
        DebugLog.LogException(ex)
    End Sub

    ''' <summary>
    ''' The wait around the service's run goes to the log only: a service shows no window or
    ''' cursor.
    ''' </summary>
    Friend Shared Sub StartWait()
        DebugLog.LogMessage("StartWait")
    End Sub

    Friend Shared Sub StopWait()
        DebugLog.LogMessage("StopWait")
    End Sub

End Class
