''' <summary>
''' Forwards BeginWait and EndWait to Logger's wait start and stop calls.
''' </summary>
Module UiHelpers

    Friend Sub BeginWait()
        Logger.StartWait()
    End Sub

    Friend Sub EndWait()
        Logger.StopWait()
    End Sub

End Module
