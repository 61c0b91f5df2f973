Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' CrashReporter.Install runs first, so it is already in place while the persistent store
        ''' and single-instance setup run.
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            CrashReporter.Install()
            PersistentStore.Initialize()
            SingleInstance.Initialize()
        End Sub

        Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
            ' Shutdown releases in reverse order of startup: single instance first, then the
            ' persistent store.
            SingleInstance.Shutdown()
            PersistentStore.Shutdown()
        End Sub

    End Class

End Namespace
