''' <summary>
''' Writes timestamped, thread-tagged lines to a log file that exists only when a command-line
''' switch names it. OpenLogFile must run first to create the writer and set the flag, and until
''' then, or after CloseLogFile, every message is dropped. All logging funnels through LogMessage,
''' with one lock guarding the writer and flag.
''' </summary>
Module DebugLog

#Region " Debug Logging "

    Dim sync As New Object
    Dim lLogging As Boolean = False
    Dim lWriter As IO.StreamWriter = Nothing

    ' Provides a composite format specifier
    Friend Sub LogFormatted(ByVal FormatString As String, ByVal Parm1 As Object, ByVal Parm2 As Object, ByVal Parm3 As Object, ByVal Parm4 As Object, ByVal Parm5 As Object, ByVal Parm6 As Object, ByVal Parm7 As Object, ByVal Parm8 As Object, ByVal Parm9 As Object)
        ' Exactly nine arguments are passed, so placeholders may use indexes 0 through 8, and a
        ' higher index makes String.Format throw.
        LogMessage(String.Format(FormatString, Parm1, Parm2, Parm3, Parm4, Parm5, Parm6, Parm7, Parm8, Parm9))
    End Sub

    Friend Sub LogMessage(ByVal LogString As String)

        If lLogging = False Then Exit Sub
        If LogString = String.Empty Then Exit Sub

        Dim S As String = String.Empty

        Dim Time As DateTime = Now()

        ' Write current date/time
        S = Time.DayOfYear.ToString & ResourceStrings.LookupString(-1790320255) & Time.Hour.ToString(ResourceStrings.LookupString(-1790320247)) & ResourceStrings.LookupString(-1790320255) & Time.Minute.ToString(ResourceStrings.LookupString(-1790320247))
        S = S & ResourceStrings.LookupString(-1790320255) & Time.Second.ToString(ResourceStrings.LookupString(-1790320247)) & ResourceStrings.LookupString(-1790320255) & Time.Millisecond.ToString(ResourceStrings.LookupString(-1790320240))

        ' Get the thread id
        S = S & ResourceStrings.LookupString(-1790320229) & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & ResourceStrings.LookupString(-1790320158)

        ' Log message
        S += LogString

        ' Actually write the string
        SyncLock sync

            ' Check again to make sure the log file was not stopped.
            If lLogging = False Then Exit Sub
            ' Write errors are swallowed, so logging never throws into the caller.
            Try
                lWriter.WriteLine(S)
            Catch
            End Try

        End SyncLock

    End Sub

    Friend Sub LogException(ByVal ex As Exception)
        LogMessage(ResourceStrings.LookupString(-1790320148))
        LogMessage(ex.Message)
        LogMessage(ex.StackTrace.ToString)
        If Not ex.InnerException Is Nothing Then
            LogMessage(ResourceStrings.LookupString(-1790320188))
            LogMessage(ex.InnerException.Message)
            LogMessage(ex.InnerException.StackTrace)
        End If
    End Sub

    Friend Sub OpenLogFile()

        Dim File As String = String.Empty

        Dim lCommands() As String = System.Environment.GetCommandLineArgs()

        ' Check the command line for the log file switch
        For Each S As String In lCommands
            ' Matching is case-insensitive because the argument is lowered first, which also
            ' lowercases the extracted path.
            S = S.ToLower
            If Left(S, 5) = ResourceStrings.LookupString(-1790320606) = True _
            Or Left(S, 5) = ResourceStrings.LookupString(-1790320594) = True Then
                ' Everything after the five-character switch becomes the path, and the first
                ' matching argument wins.
                File = S.Remove(0, 5)
                Exit For
            End If
        Next

        If File = String.Empty Then Exit Sub

        ' Open log file and start writing to it.
        SyncLock sync

            Try

                ' Append is False, so an existing file is overwritten, and text is written as
                ' UTF-16.
                lWriter = New IO.StreamWriter(File, False, System.Text.Encoding.Unicode)
                lWriter.AutoFlush = True
                lLogging = True

            Catch
                ' If the file cannot be opened, logging stays off and later messages are
                ' discarded.
                lLogging = False
                lWriter = Nothing
            End Try

        End SyncLock

    End Sub

    Friend Sub CloseLogFile()

        If lLogging = False Then Exit Sub

        SyncLock sync
            ' The flag is cleared under the lock before closing, so LogMessage's re-check inside
            ' the lock skips the closed stream.
            lLogging = False
            lWriter.Close()
        End SyncLock

    End Sub

#End Region

End Module
