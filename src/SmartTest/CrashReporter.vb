' Catches unhandled exceptions from Windows Forms UI threads and from the whole AppDomain, turns
' each one into a detailed text report, and, depending on shared settings, logs it to a file and
' posts it over HTTP. Install must run first: it reads app settings over the static defaults,
' records the entry assembly, hooks both exception events and replaces the trace listeners. On a
' crash, ShowException runs the registered callbacks and may ask for consent through
' ErrorReportForm. It then calls SubmitError, which builds the report from the CreateString*
' helpers, lets report filters edit it, wraps it with BuildPayload and hands it to
' ApplicationErrorStartWebService for payload filtering and the POST. Settings, callback chains,
' timers and computed hashes are all shared static state, and exit callbacks plus an optional
' process kill end every handled crash.
Option Explicit On

Imports System.Configuration
Imports System.IO
Imports System.Management
Imports System.Net
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Every member is Shared, so one set of settings, callbacks, timers and hashes serves the whole
''' process; Friend limits direct use to this assembly.
''' </summary>
Friend NotInheritable Class CrashReporter

    ''' <summary>
    ''' Filled by GetHardwareDetails and appended to the input of CreateStringHardwareHash.
    ''' CreateStringExceptionMessage builds the hardware section before it computes the hash, so the
    ''' first hash already includes this value when that query succeeded. If the query failed,
    ''' concatenating Nothing with &amp; adds nothing.
    ''' </summary>
    Private Shared s_hardwareId As String
    Private Shared s_exception As Exception
    ''' <summary>
    ''' Each callback and filter field holds a multicast delegate built by the Add and Remove
    ''' methods below. Nothing means no handler, and every invoke site checks for Nothing first and
    ''' swallows whatever the handlers throw.
    ''' </summary>
    Private Shared s_crashCallbacks As CrashCallback
    Private Shared s_exitCallbacks As ExitCallback
    Private Shared s_errorCallbacks As ErrorCallback
    Private Shared s_preReportCallbacks As PreReportCallback
    ''' <summary>
    ''' Report and payload filters receive their text ByRef, so each handler in a chain sees, and
    ''' may replace, the result left by the handlers added before it.
    ''' </summary>
    Private Shared s_reportFilters As ReportFilter
    Private Shared s_payloadFilters As PayloadFilter

    ' define timed checkpoint logging utilities
    Private Shared s_timers As Collection = New Collection

    ''' <summary>
    ''' Has no public setter, so only GetSettings can change it. When it is true, ShowException ends
    ''' in KillApplication from its Finally block, even after a failure inside its own handling.
    ''' </summary>
    Private Shared s_killProcessWhenDone As Boolean = True
    Private Shared s_sendReport As Boolean = True
    Private Shared s_showDialog As Boolean = True
    Private Shared s_requireConsent As Boolean = False
    Private Shared s_promptWithMessage As Boolean = True
    Private Shared s_logToFile As Boolean = True
    Private Shared s_silentMode As Boolean = False
    ''' <summary>
    ''' When this is true and a debugger is attached, Install returns before hooking anything, so
    ''' exceptions reach the debugger as usual.
    ''' </summary>
    Private Shared s_skipWhenDebugging As Boolean = True
    Private Shared s_customMessage As String = String.Empty
    ''' <summary>
    ''' These defaults apply until Install calls GetSettings, which reads app settings over most of
    ''' them; s_productName, s_logFilePath and s_reportUrl are not read from settings.
    ''' </summary>
    Private Shared s_productName As String = ResourceStrings.LookupString(-1790314498)
    Private Shared s_logFilePath As String = ResourceStrings.LookupString(-1790314883)
    Private Shared s_reportUrl As String = ResourceStrings.LookupString(-1790314930)
    ''' <summary>
    ''' s_customerName, s_customerEmail, s_hardwareHash, s_stackHash and s_buildNumber all start
    ''' from the same looked-up string. Install compares the customer fields against it to spot an
    ''' unconfigured reporter, and CreateStringExceptionMessage compares the hashes against it to
    ''' decide whether to compute them.
    ''' </summary>
    Private Shared s_customerName As String = ResourceStrings.LookupString(-1790314831)
    Private Shared s_customerEmail As String = ResourceStrings.LookupString(-1790314831)
    Private Shared s_hardwareHash As String = ResourceStrings.LookupString(-1790314831)
    Private Shared s_stackHash As String = ResourceStrings.LookupString(-1790314831)
    Private Shared s_userComments As String = ResourceStrings.LookupString(-1790314823)
    ''' <summary>
    ''' Set during type initialization from Assembly.GetCallingAssembly; GetSettings replaces it
    ''' when a non-empty version setting exists.
    ''' </summary>
    Private Shared s_applicationVersion As String = Reflection.Assembly.GetCallingAssembly.GetName.Version.ToString
    Private Shared s_applicationId As String = ResourceStrings.LookupString(-1790314659)
    Private Shared s_emailSubject As String = ResourceStrings.LookupString(-1790314797)
    Private Shared s_supportEmail As String = ResourceStrings.LookupString(-1790315225)
    ''' <summary>
    ''' Parsed with CInt, which throws for non-numeric text; GetSettings round-trips this value
    ''' through CStr and CInt when it reads the build-number setting.
    ''' </summary>
    Private Shared s_buildNumber As Integer = CInt(ResourceStrings.LookupString(-1790314831))

    ''' <summary>
    ''' Set once by MapAssembly during Install and read by ShowException and
    ''' CreateStringStackTraceFrame. While it is Nothing, the version lookup in ShowException
    ''' throws, its Catch logs that failure, and no dialog or report follows.
    ''' </summary>
    Private Shared m_assembly As Assembly = Nothing

#Region "Configuration Properties"

    ''' <summary>
    ''' Plain accessors over the shared fields. GetSettings passes each field as its own default, so
    ''' a value set here before Install stays unless app settings override it, and a value set after
    ''' Install is used as is.
    ''' </summary>
    Public Shared Function GetCustomMessage() As String
        Return s_customMessage
    End Function

    Public Shared Sub SetCustomMessage(ByVal value As String)
        s_customMessage = value
    End Sub

    Public Shared Function GetSilentMode() As Boolean
        Return s_silentMode
    End Function

    Public Shared Sub SetSilentMode(ByVal value As Boolean)
        s_silentMode = value
    End Sub

    Public Shared Function GetProductName() As String
        Return s_productName
    End Function

    Public Shared Sub SetProductName(ByVal value As String)
        s_productName = value
    End Sub

    Public Shared Function GetLogFilePath() As String
        Return s_logFilePath
    End Function

    Public Shared Sub SetLogFilePath(ByVal value As String)
        s_logFilePath = value
    End Sub

    Public Shared Function GetLogToFile() As Boolean
        Return s_logToFile
    End Function

    Public Shared Sub SetLogToFile(ByVal value As Boolean)
        s_logToFile = value
    End Sub

    Public Shared Function GetSupportEmail() As String
        Return s_supportEmail
    End Function

    Public Shared Sub SetSupportEmail(ByVal value As String)
        s_supportEmail = value
    End Sub

    Public Shared Function GetEmailSubject() As String
        Return s_emailSubject
    End Function

    Public Shared Sub SetEmailSubject(ByVal value As String)
        s_emailSubject = value
    End Sub

    ''' <summary>
    ''' Consulted only when the dialog is shown; in that case only a DialogResult.OK lets the report
    ''' go out.
    ''' </summary>
    Public Shared Function GetRequireConsent() As Boolean
        Return s_requireConsent
    End Function

    Public Shared Sub SetRequireConsent(ByVal value As Boolean)
        s_requireConsent = value
    End Sub

    ''' <summary>
    ''' Backs s_promptWithMessage: when it is true, ShowException appends the crash message to
    ''' s_userComments before showing the dialog.
    ''' </summary>
    Public Shared Function GetIncludeUserMessage() As Boolean
        Return s_promptWithMessage
    End Function

    Public Shared Sub SetIncludeUserMessage(ByVal value As Boolean)
        s_promptWithMessage = value
    End Sub

    Public Shared Function GetUserComments() As String
        Return s_userComments
    End Function

    Public Shared Sub SetUserComments(ByVal value As String)
        s_userComments = value
    End Sub

    ''' <summary>
    ''' The stack hash is computed only while this field holds its initial value, so after the first
    ''' report every later payload repeats that hash unless it is set again here.
    ''' </summary>
    Public Shared Function GetStackHash() As String
        Return s_stackHash
    End Function

    Public Shared Sub SetStackHash(ByVal value As String)
        s_stackHash = value
    End Sub

    ''' <summary>
    ''' The build number is sent as the second field of every payload that BuildPayload produces.
    ''' </summary>
    Public Shared Function GetBuildNumber() As Integer
        Return s_buildNumber
    End Function

    Public Shared Sub SetBuildNumber(ByVal value As Integer)
        s_buildNumber = value
    End Sub

    Public Shared Function GetApplicationId() As String
        Return s_applicationId
    End Function

    Public Shared Sub SetApplicationId(ByVal value As String)
        s_applicationId = value
    End Sub

    Public Shared Function GetApplicationVersion() As String
        Return s_applicationVersion
    End Function

    Public Shared Sub SetApplicationVersion(ByVal value As String)
        s_applicationVersion = value
    End Sub

    ''' <summary>
    ''' When this is false, SubmitError still builds and logs the report if s_logToFile is true, but
    ''' it never calls the web service.
    ''' </summary>
    Public Shared Function GetSendReport() As Boolean
        Return s_sendReport
    End Function

    Public Shared Sub SetSendReport(ByVal value As Boolean)
        s_sendReport = value
    End Sub

    Private Shared Function GetReportUrl() As String
        Return s_reportUrl
    End Function

    Private Shared Sub SetReportUrl(ByVal value As String)
        s_reportUrl = value
    End Sub

    Public Shared Function GetCustomerName() As String
        Return s_customerName
    End Function

    Public Shared Sub SetCustomerName(ByVal value As String)
        s_customerName = value
    End Sub

    Public Shared Function GetCustomerEmail() As String
        Return s_customerEmail
    End Function

    Public Shared Sub SetCustomerEmail(ByVal value As String)
        s_customerEmail = value
    End Sub

    ''' <summary>
    ''' Once CreateStringExceptionMessage has computed the hardware hash, the field no longer holds
    ''' its initial value, so later reports reuse it. Setting a value here before a crash makes
    ''' every payload carry that value instead.
    ''' </summary>
    Public Shared Function GetHardwareHash() As String
        Return s_hardwareHash
    End Function

    Public Shared Sub SetHardwareHash(ByVal value As String)
        s_hardwareHash = value
    End Sub

    ''' <summary>
    ''' When this is false, ShowException skips the dialog and submits without asking, whatever
    ''' s_requireConsent says.
    ''' </summary>
    Public Shared Function GetShowDialog() As Boolean
        Return s_showDialog
    End Function

    Public Shared Sub SetShowDialog(ByVal value As Boolean)
        s_showDialog = value
    End Sub

#End Region

#Region "Callbacks"

    ''' <summary>
    ''' Synchronized on a Shared method locks on the type object, so concurrent Add and Remove calls
    ''' cannot lose each other's updates. Delegate.Combine with a Nothing chain returns the new
    ''' callback itself, and adding the same callback twice makes it run twice.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub AddCrashCallback(ByVal callback As CrashCallback)
        s_crashCallbacks = CType([Delegate].Combine(s_crashCallbacks, callback), CrashCallback)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub RemoveCrashCallback(ByVal callback As CrashCallback)
        ' Delegate.Remove drops the last matching occurrence and leaves the chain unchanged if the
        ' callback was never added. It returns Nothing once the chain is empty, which the invoke
        ' sites treat as no handler.
        s_crashCallbacks = CType([Delegate].Remove(s_crashCallbacks, callback), CrashCallback)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub AddExitCallback(ByVal callback As ExitCallback)
        s_exitCallbacks = CType([Delegate].Combine(s_exitCallbacks, callback), ExitCallback)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub RemoveExitCallback(ByVal callback As ExitCallback)
        s_exitCallbacks = CType([Delegate].Remove(s_exitCallbacks, callback), ExitCallback)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub AddErrorCallback(ByVal callback As ErrorCallback)
        s_errorCallbacks = CType([Delegate].Combine(s_errorCallbacks, callback), ErrorCallback)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub RemoveErrorCallback(ByVal callback As ErrorCallback)
        s_errorCallbacks = CType([Delegate].Remove(s_errorCallbacks, callback), ErrorCallback)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub AddPreReportCallback(ByVal callback As PreReportCallback)
        s_preReportCallbacks = CType([Delegate].Combine(s_preReportCallbacks, callback), PreReportCallback)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub RemovePreReportCallback(ByVal callback As PreReportCallback)
        s_preReportCallbacks = CType([Delegate].Remove(s_preReportCallbacks, callback), PreReportCallback)
    End Sub

    ''' <summary>
    ''' Report filters run in SubmitError after the report has already been logged, so they change
    ''' only what is sent, never the log entry.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub AddReportFilter(ByVal filter As ReportFilter)
        s_reportFilters = CType([Delegate].Combine(s_reportFilters, filter), ReportFilter)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub RemoveReportFilter(ByVal filter As ReportFilter)
        s_reportFilters = CType([Delegate].Remove(s_reportFilters, filter), ReportFilter)
    End Sub

    ''' <summary>
    ''' Payload filters see the complete envelope from BuildPayload, and
    ''' ApplicationErrorStartWebService drops the send if a filter breaks the envelope's leading
    ''' marker.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub AddPayloadFilter(ByVal filter As PayloadFilter)
        s_payloadFilters = CType([Delegate].Combine(s_payloadFilters, filter), PayloadFilter)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Sub RemovePayloadFilter(ByVal filter As PayloadFilter)
        s_payloadFilters = CType([Delegate].Remove(s_payloadFilters, filter), PayloadFilter)
    End Sub

#End Region

#Region "Application Settings"

    ''' <summary>
    ''' The key is a looked-up prefix plus settingName. A value that lowercases to either of two
    ''' looked-up strings parses as True, and anything else parses as False. The parsed value is
    ''' used only when it differs from fallbackVal, so with fallback True a setting can only switch
    ''' an option off, and with fallback False it can only switch it on. A missing setting or a read
    ''' failure keeps defaultVal.
    ''' </summary>
    Private Shared Function GetSettingBool(ByVal defaultVal As Boolean, ByVal settingName As String, ByVal fallbackVal As Boolean) As Boolean

        Dim myVal As String
        Dim myValLower As String
        Dim a As Boolean

        Try

            myVal = ConfigurationManager.AppSettings.Get(ResourceStrings.LookupString(-1790315163) & settingName)

            ' A missing setting keeps defaultVal.
            If myVal = Nothing Then
                ' A VB string compared with = Nothing is also equal when it is empty, so an empty
                ' setting counts as missing too.
                Return defaultVal
            End If

            myValLower = myVal.ToLower
            If myValLower = ResourceStrings.LookupString(-1790314659) OrElse myValLower = ResourceStrings.LookupString(-1790315149) Then
                a = True
            Else
                a = False
            End If

        Catch e As Exception
            ' Any failure reading configuration, such as a malformed config file, leaves the
            ' option as it was.
            Return defaultVal
        End Try

        ' when different than the fallback, use value from settings
        If a <> fallbackVal Then
            ' Example with s_showDialog and fallback True: a setting that parses as True gives a =
            ' True, which equals the fallback, so the current default is returned; any other text
            ' gives a = False and returns False.
            Return a
        Else
            Return defaultVal
        End If

    End Function

    ''' <summary>
    ''' Returns the setting when it is present, non-empty and different from errVal, otherwise
    ''' defaultVal. For most fields GetSettings passes the field's initial looked-up value as
    ''' errVal, so configuring exactly that value leaves whatever the field currently holds.
    ''' </summary>
    Private Shared Function GetSettingString(ByVal defaultVal As String, ByVal settingName As String, ByVal errVal As String) As String

        Dim myVal As String
        Dim returnVal As String

        Try

            myVal = ConfigurationManager.AppSettings.Get(ResourceStrings.LookupString(-1790315163) & settingName)

            If myVal = Nothing Then
                returnVal = defaultVal
            Else
                If myVal <> errVal Then
                    returnVal = myVal
                Else
                    returnVal = defaultVal
                End If
            End If

        Catch ex As Exception
            ' Any exception from the configuration system falls back to defaultVal instead of
            ' stopping Install.
            returnVal = defaultVal
        End Try

        Return returnVal

    End Function

    ''' <summary>
    ''' Runs only from Install. Each field serves as its own default, so values set through the
    ''' setters beforehand stay unless the configuration overrides them. s_killProcessWhenDone and
    ''' s_skipWhenDebugging can be changed only here.
    ''' </summary>
    Private Shared Sub GetSettings()

        ' The third argument is the parsed value that means "no change". With fallback True, as
        ' here, configuration can only switch the dialog off.
        s_showDialog = GetSettingBool(s_showDialog, ResourceStrings.LookupString(-1790315140), True)

        s_sendReport = GetSettingBool(s_sendReport, ResourceStrings.LookupString(-1790315182), True)

        ' With fallback False, configuration can only switch consent and silent mode on.
        s_requireConsent = GetSettingBool(s_requireConsent, ResourceStrings.LookupString(-1790315097), False)

        s_killProcessWhenDone = GetSettingBool(s_killProcessWhenDone, ResourceStrings.LookupString(-1790315078), True)

        s_promptWithMessage = GetSettingBool(s_promptWithMessage, ResourceStrings.LookupString(-1790315126), True)

        s_logToFile = GetSettingBool(s_logToFile, ResourceStrings.LookupString(-1790315035), True)

        s_silentMode = GetSettingBool(s_silentMode, ResourceStrings.LookupString(-1790315016), False)

        s_skipWhenDebugging = GetSettingBool(s_skipWhenDebugging, ResourceStrings.LookupString(-1790315057), True)

        s_userComments = GetSettingString(s_userComments, ResourceStrings.LookupString(-1790315483), ResourceStrings.LookupString(-1790314823))

        s_emailSubject = GetSettingString(s_emailSubject, ResourceStrings.LookupString(-1790315462), ResourceStrings.LookupString(-1790314797))

        s_stackHash = GetSettingString(s_stackHash, ResourceStrings.LookupString(-1790315502), ResourceStrings.LookupString(-1790314831))

        s_hardwareHash = GetSettingString(s_hardwareHash, ResourceStrings.LookupString(-1790315416), ResourceStrings.LookupString(-1790314831))

        s_applicationId = GetSettingString(s_applicationId, ResourceStrings.LookupString(-1790315393), ResourceStrings.LookupString(-1790314659))

        ' The build number goes through GetSettingString as text. A non-numeric setting makes CInt
        ' throw here, outside GetSettingString's Try, so the exception leaves GetSettings and
        ' Install.
        s_buildNumber = CInt(GetSettingString(CStr(s_buildNumber), ResourceStrings.LookupString(-1790315435), ResourceStrings.LookupString(-1790314831)))

        s_supportEmail = GetSettingString(s_supportEmail, ResourceStrings.LookupString(-1790315353), ResourceStrings.LookupString(-1790315225))

        s_customerName = GetSettingString(s_customerName, ResourceStrings.LookupString(-1790315334), ResourceStrings.LookupString(-1790314831))

        s_customerEmail = GetSettingString(s_customerEmail, ResourceStrings.LookupString(-1790315382), ResourceStrings.LookupString(-1790314831))

        ' String.Empty as errVal adds nothing, because an empty setting already counts as missing;
        ' any other version text replaces the assembly version.
        s_applicationVersion = GetSettingString(s_applicationVersion, ResourceStrings.LookupString(-1790315366), String.Empty)

    End Sub

#End Region

    ''' <summary>
    ''' Call once at startup, before the first form is created: SetUnhandledExceptionMode throws
    ''' InvalidOperationException once a window exists. GetSettings runs before the debugger check,
    ''' so settings are applied even when hooking is skipped.
    ''' </summary>
    Public Shared Sub Install()

        GetSettings()

        ' testing...
        If System.Diagnostics.Debugger.IsAttached And s_skipWhenDebugging Then
            ' Returning here leaves the ThreadException and UnhandledException events unhooked and
            ' the trace listeners untouched; And evaluates both operands.
            Return
        ElseIf s_customerName = ResourceStrings.LookupString(-1790314831) Or s_customerEmail = ResourceStrings.LookupString(-1790314831) Then
            ' the reporter has not been configured yet
            MsgBox(ResourceStrings.LookupString(-1790315279), MsgBoxStyle.Information, ResourceStrings.LookupString(-1790315738))
        End If

        ' Also reached after the unconfigured-reporter message box, which is only informational,
        ' so installation continues either way. MapAssembly runs before the handlers are attached,
        ' so m_assembly is set by the time a crash is handled.
        MapAssembly()

        ' catch any unhandled *local* exceptions
        RemoveHandler System.Windows.Forms.Application.ThreadException, AddressOf AppThreadException
        ' Removing first makes repeated Install calls attach the handler once, not once per call.
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf AppThreadException

        ' CatchException routes UI-thread exceptions to ThreadException instead of the default
        ' Windows Forms error dialog.
        System.Windows.Forms.Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)

        ' catch *all* exceptions in the AppDomain... this is where all the other "stuff" ends up
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppUnhandledException
        ' This event sees exceptions from non-UI threads and anything not routed through
        ' ThreadException. The process normally goes down once its handlers return, so this is
        ' where such crashes get reported.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppUnhandledException

        ' Clearing removes the default listener, so Trace and Debug output is discarded. A
        ' Trace.Fail or a failed Debug.Assert then raises an exception from ThrowingTraceListener
        ' instead of showing the assertion dialog, and if nothing catches it, that exception
        ' reaches the handlers above.
        System.Diagnostics.Trace.Listeners.Clear()
        System.Diagnostics.Trace.Listeners.Add(New ThrowingTraceListener)

    End Sub

    ''' <summary>
    ''' Adapts the Windows Forms event to UnhandledExceptionEventArgs, with IsTerminating set to
    ''' False, so both hooks share ShowException.
    ''' </summary>
    Private Shared Sub AppThreadException( _
                ByVal sender As Object, _
                ByVal e As System.Threading.ThreadExceptionEventArgs)

        Dim appUnhandledEventArgs As New UnhandledExceptionEventArgs(e.Exception, False)
        ShowException(sender, appUnhandledEventArgs)

    End Sub

    Private Shared Sub AppUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)

        ShowException(sender, e)

    End Sub

    ''' <summary>
    ''' Appends the text without adding a newline, so callers supply their own separators. It does
    ''' nothing when s_logToFile is false, and failures to open or write the file are swallowed
    ''' rather than raised during crash handling.
    ''' </summary>
    Private Shared Sub Log(ByVal line As String)

        If Not s_logToFile Then
            Return
        End If

        Dim stream As StreamWriter = Nothing
        Try
            ' Append mode creates the file if it is absent. The writer is opened and closed on
            ' each call, so nothing stays buffered if KillApplication ends the process right
            ' after.
            stream = New StreamWriter(s_logFilePath, True)
            stream.AutoFlush = True
        Catch ex As Exception
            Return
        End Try

        Try
            stream.AutoFlush = True
            stream.Write(line)
        Catch ex As Exception
        Finally
            If Not stream Is Nothing Then
                stream.Close()
            End If
        End Try

    End Sub

#Region "Exception handling"

    ''' <summary>
    ''' Runs in a fixed order: crash callbacks, version lookup, error callbacks, the optional
    ''' dialog, then submission or local logging, and finally exit callbacks and the optional kill
    ''' in Finally. Exceptions from the crash and error callbacks are swallowed, so a failing
    ''' handler does not stop the report.
    ''' </summary>
    Private Shared Sub ShowException(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)

        ' ExceptionObject is typed Object, so CType throws InvalidCastException when it is not an
        ' Exception. That happens before any Try, so in that case no callbacks run and no kill
        ' follows.
        Dim crashException As Exception = CType(e.ExceptionObject, Exception)

        ' let the local application handle "before exception" tasks (close files, release resources, etc...)
        Try
            ' Crash callbacks run before the version lookup, so they still run when m_assembly is
            ' Nothing.
            If s_crashCallbacks IsNot Nothing Then
                s_crashCallbacks.Invoke()
            End If
        Catch

        End Try

        Try

            ' The version of the assembly found by MapAssembly. It goes into the log line here and
            ' in SubmitError, while the payload carries s_applicationVersion instead.
            Dim TmpAppLibVersion As String = m_assembly.GetName.Version.ToString

            Try
                If s_errorCallbacks IsNot Nothing Then
                    s_errorCallbacks.Invoke()
                End If
            Catch

            End Try

            ' s_showDialog decides whether the user sees ErrorReportForm; the consent check below
            ' applies only inside this branch, and without the dialog the report is submitted
            ' regardless of s_requireConsent.
            If s_showDialog Then

                Dim dialog As New ErrorReportForm()

                Dim dialogStatus As DialogResult = DialogResult.Cancel

                Try

                    ' add exception message to the user comments
                    If s_promptWithMessage Then
                        ' Changes the shared s_userComments in place, so a second crash handled in
                        ' the same process appends another message after the first.
                        s_userComments = s_userComments & ResourceStrings.LookupString(-1790315723) & crashException.Message
                    End If

                    ' ShowDialog is modal, so the handling thread waits here until the form
                    ' closes.
                    dialogStatus = dialog.ShowDialog()

                Catch
                End Try

                ' When ShowDialog throws, dialogStatus keeps its initial Cancel, so no consent is
                ' given.
                If s_requireConsent Then
                    ' Only an OK result sends the report. Any other result only writes the report
                    ' to the log, using the same version, separator and report layout as
                    ' SubmitError, and the pre-report callbacks and filters are skipped.
                    If dialogStatus = DialogResult.OK Then

                        ' log and send exception information
                        SubmitError(crashException, TmpAppLibVersion)

                    ElseIf s_logToFile Then

                        ' construct the exception message to be written to log
                        Dim exceptionReport As String = CreateStringExceptionMessage(crashException)

                        ' write exception message to log (user sends no report)
                        Log(ResourceStrings.LookupString(-1790315716) & TmpAppLibVersion & ResourceStrings.LookupString(-1790315723) & exceptionReport)
                    End If
                Else

                    ' log and send exception information
                    SubmitError(crashException, TmpAppLibVersion)
                End If

            Else ' do not prompt before sending the report

                SubmitError(crashException, TmpAppLibVersion)

            End If

        Catch ex As Exception

            ' Logs the failure of the handling itself, with its message and stack, not the
            ' original crash, whose report is lost on this path; it reaches the log only when
            ' s_logToFile is true.
            Log(ResourceStrings.LookupString(-1790315758) & ex.Message & ResourceStrings.LookupString(-1790315659) & ex.StackTrace & ResourceStrings.LookupString(-1790315723))

        Finally

            Try
                ' If an exit callback throws, the inner Finally still runs the kill; if the kill
                ' is off, that exception leaves ShowException.
                If s_exitCallbacks IsNot Nothing Then
                    s_exitCallbacks.Invoke()
                End If
            Finally

                ' prevent the application from running on in an unknown state
                If s_killProcessWhenDone Then
                    ' Runs whether or not reporting succeeded, and on the ThreadException path it
                    ' ends a process that CatchException would otherwise keep running.
                    KillApplication()
                End If

            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Process.Kill ends the process immediately without normal shutdown, so later handlers and
    ''' finalizers do not run.
    ''' </summary>
    Private Shared Sub KillApplication()
        Process.GetCurrentProcess().Kill()
    End Sub

    ''' <summary>
    ''' Fills m_assembly once and keeps it. GetEntryAssembly is Nothing when the process was started
    ''' from unmanaged code, and in that case the assembly of the calling method is used instead.
    ''' </summary>
    Private Shared Sub MapAssembly()
        If (m_assembly Is Nothing) Then
            If (Assembly.GetEntryAssembly() Is Nothing) Then
                m_assembly = Assembly.GetCallingAssembly()
            Else
                m_assembly = Assembly.GetEntryAssembly()
            End If
        End If
    End Sub

    Private Shared Function EnsureLastCharacterIsPunctuation(ByVal value As String) As String
        Return CStr(IIf(Right(value, 1) = ResourceStrings.LookupString(-1790315701), value, value & ResourceStrings.LookupString(-1790315701)))
    End Function

    ' construct the complete report based on exception properties
    Private Shared Function CreateStringExceptionMessage(ByVal exception As Exception) As String

        ' The report runs in this order: the top exception, each inner exception from outermost to
        ' innermost, then timers, memory, hardware, environment and processes. Each builder
        ' catches its own failures, so one failing section does not lose the rest.
        Dim allMessages As New StringBuilder
        Dim localStackTrace As String = String.Empty

        With allMessages

            ' add the exception message
            .Append(CreateStringExceptionMessageItem(exception))

            ' add inner exceptions...
            Dim inner As Exception = exception.InnerException
            ' Walks the InnerException chain until it reaches Nothing; an exception with two
            ' nested inner exceptions produces three item sections, all under the same heading.
            While inner IsNot Nothing

                ' add inner exception information
                .Append(CreateStringExceptionMessageItem(inner))

                ' next loop
                inner = inner.InnerException
            End While

            .Append(CreateStringTimers())
            .Append(CreateStringMemory())
            .Append(CreateStringHardware())
            .Append(CreateStringEnvironment())
            .Append(CreateStringProcesses())
        End With

        ' set call stack hash
        If s_stackHash = ResourceStrings.LookupString(-1790314831) Then
            ' Computed only while the field holds its initial value, so the first report in a
            ' process fixes the stack hash for every later payload. If StackTrace is Nothing,
            ' hashing fails and the initial value stays, so the next report tries again.
            s_stackHash = CreateStringStackHash(exception.StackTrace)
        End If

        ' set hardware hash
        If s_hardwareHash = ResourceStrings.LookupString(-1790314831) Then
            ' The same rule applies to the hardware hash. It runs after CreateStringHardware has
            ' just set s_hardwareId, so that value enters the hash.
            s_hardwareHash = CreateStringHardwareHash()
        End If

        Return allMessages.ToString

    End Function

    ' construct individual exception message:
    ' exception: data
    ' exception: message
    ' exception: source
    ' exception: stacktrace
    ' exception: type
    ' exception: targetsite

    Private Shared Function CreateStringExceptionMessageItem(ByVal exception As Exception) As String

        Dim allMessages As String = String.Empty

        ' Everything is built inside one Try. Any exception, such as a Nothing value in Data or a
        ' Nothing TargetSite, replaces the whole item with a single line that pairs the section
        ' name with a looked-up failure text. The result is assigned to the function name and
        ' returned when the function ends.
        Try ' add exception information

            ' define some local variables
            Dim dataKey As Object, i As Integer = 0

            ' add to string
            For Each dataKey In exception.Data.Keys
                ' Each Data entry becomes a key line and a value line numbered from 1, so two
                ' entries produce the suffixes 1, 1, 2, 2. These lines are built first but placed
                ' after the standard fields.
                allMessages &= FormatKeyValue(ResourceStrings.LookupString(-1790315693) & (i + 1).ToString, dataKey.ToString, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790315597) & (i + 1).ToString, exception.Data(dataKey.ToString).ToString, ResourceStrings.LookupString(-1790314659))
                i += 1
            Next

            ' build the message
            CreateStringExceptionMessageItem = _
                FormatSectionHeader(ResourceStrings.LookupString(-1790315630)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790315543), exception.Message, ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790315583), exception.Source, ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790315562), CreateStringCallStack(exception, ResourceStrings.LookupString(-1790315982)), ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790316015), exception.GetType().ToString, ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790315932), exception.TargetSite.ToString, ResourceStrings.LookupString(-1790314659)) & _
                allMessages

        Catch

            Return FormatKeyValue(ResourceStrings.LookupString(-1790315630), ResourceStrings.LookupString(-1790315914), ResourceStrings.LookupString(-1790314659))

        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the trace frame by frame from StackTrace(exception, True), which includes file,
    ''' line and column when symbol files are available. Frames whose declaring type name contains
    ''' sIgnoreAssemblyName are left out, and an empty filter keeps every frame.
    ''' </summary>
    Private Shared Function CreateStringCallStack(ByVal exception As Exception, _
                                                  ByVal sIgnoreAssemblyName As String) As String

        Try

            ' retrieve the stack trace of the exception
            Dim st As StackTrace = New System.Diagnostics.StackTrace(exception, True)

            ' list out the calling method names for the stack trace
            Dim sb As StringBuilder = New StringBuilder()
            Dim i As Integer
            For i = 0 To st.FrameCount - 1
                Dim sf As StackFrame = st.GetFrame(i)
                Dim mi As MethodBase = sf.GetMethod()
                ' filter by type name
                If sIgnoreAssemblyName = String.Empty OrElse mi.DeclaringType.Name.IndexOf(sIgnoreAssemblyName) <= -1 Then
                    sb.Append(CreateStringStackTraceFrame(sf))
                End If
            Next

            ' add newline to trace...
            sb.Append(System.Environment.NewLine)

            Return sb.ToString()

        Catch

            ' Any exception loses the whole trace, not just the frame that caused it.
            Return ResourceStrings.LookupString(-1790315914)

        End Try

    End Function

    ''' <summary>
    ''' Produces two lines per frame. The first holds the namespace, type, method and parameter
    ''' list. The second holds the location: the assembly file plus native offset when no source
    ''' file is known, otherwise the source file with line, column and, when known, IL offset.
    ''' </summary>
    Private Shared Function CreateStringStackTraceFrame(ByVal frame As StackFrame) As String

        Dim sb As StringBuilder = New StringBuilder
        Dim mb As MethodBase = frame.GetMethod

        With sb
            .Append(ResourceStrings.LookupString(-1790315964))
            .Append(mb.DeclaringType.Namespace)
            .Append("."c)
            .Append(mb.DeclaringType.Name)
            .Append("."c)
            .Append(mb.Name)

            ' Evaluate the parameters
            Dim sigParameters() As ParameterInfo = frame.GetMethod.GetParameters()
            .Append("("c)

            ' add parameters to outgoing string
            Dim i As Integer = 0
            For Each paramInfo As ParameterInfo In sigParameters
                i = i + 1
                ' A separator goes before every parameter except the first. For parameters x As
                ' Integer and y As String the output is x, the name-type text, Int32, the list
                ' separator, y, the name-type text, String.
                If i > 1 Then
                    .Append(ResourceStrings.LookupString(-1790315954))
                End If
                .Append(paramInfo.Name)
                .Append(ResourceStrings.LookupString(-1790315943))
                .Append(paramInfo.ParameterType.Name)
            Next
            .Append(")"c)

            .Append(System.Environment.NewLine)

            .Append(ResourceStrings.LookupString(-1790315870))

            ' Evaluate the location within the file
            If frame.GetFileName Is Nothing OrElse frame.GetFileName.Length = 0 Then

                ' Get the location in the assembly
                .Append(Path.GetFileName(m_assembly.CodeBase))
                .Append(ResourceStrings.LookupString(-1790315856))
                ' Uses m_assembly.CodeBase, so the assembly mapped in Install names the file even
                ' for frames from other assemblies.
                .Append(String.Format(ResourceStrings.LookupString(-1790315843), frame.GetNativeOffset))

            Else
                ' get the location within the project
                .Append(Path.GetFileName(frame.GetFileName))
                .Append(ResourceStrings.LookupString(-1790315892))
                .Append(String.Format(ResourceStrings.LookupString(-1790315878), frame.GetFileLineNumber))
                .Append(ResourceStrings.LookupString(-1790315798))
                .Append(String.Format(ResourceStrings.LookupString(-1790315783), frame.GetFileColumnNumber))

                ' GetILOffset returns StackFrame.OFFSET_UNKNOWN when the offset cannot be
                ' determined, and the IL part is then omitted.
                If frame.GetILOffset() <> StackFrame.OFFSET_UNKNOWN Then
                    .Append(ResourceStrings.LookupString(-1790315833))
                    .Append(String.Format(ResourceStrings.LookupString(-1790315878), frame.GetILOffset))
                End If

            End If

            .Append(System.Environment.NewLine)

        End With

        Return sb.ToString

    End Function

    Private Shared Function GetDefaultHeading() As String
        Return ResourceStrings.LookupString(-1790315821)
    End Function

    Private Shared Function GetDefaultFooter() As String
        Return ResourceStrings.LookupString(-1790316249)
    End Function

#End Region

#Region "Threading"

    ''' <summary>
    ''' Any exception, for instance from reading StartTime or a thread property, replaces the whole
    ''' section, including threads and start info, with one failure line.
    ''' </summary>
    Private Shared Function CreateStringProcesses() As String

        Try

            ' retrieve the current process
            Dim theProcess As Diagnostics.Process = Diagnostics.Process.GetCurrentProcess

            ' write process information for machine
            Dim allProcessInfo As String
            ' Numeric values such as TotalMilliseconds go into FormatKeyValue's String parameter
            ' and are converted implicitly with the current culture, so decimal separators follow
            ' the machine's locale. Uptime is Now minus StartTime, both in local time: a process
            ' started 90 minutes ago gives 5400 seconds, 1.5 hours and 0.0625 days.
            allProcessInfo = _
                    FormatSectionHeader(ResourceStrings.LookupString(-1790316231)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316269), theProcess.TotalProcessorTime.TotalMilliseconds, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316180), theProcess.TotalProcessorTime.TotalHours, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316209), theProcess.UserProcessorTime.TotalMilliseconds, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316119), theProcess.UserProcessorTime.TotalHours, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316151), theProcess.PrivilegedProcessorTime.TotalMilliseconds, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316055), theProcess.PrivilegedProcessorTime.TotalHours, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316081), theProcess.BasePriority, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316501), CType(theProcess.PriorityClass, Integer), ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316538), theProcess.Responding.ToString, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316447), theProcess.StartTime.ToString, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316424), (Now - theProcess.StartTime).TotalSeconds, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316451), (Now - theProcess.StartTime).TotalHours, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316356), (Now - theProcess.StartTime).TotalDays, ResourceStrings.LookupString(-1790314659)) & _
                    CreateStringProcessStartInfo(theProcess.StartInfo) & _
                    CreateStringThreads(theProcess)

            ' return the message
            Return allProcessInfo

        Catch

            Return FormatKeyValue(ResourceStrings.LookupString(-1790316231), ResourceStrings.LookupString(-1790315914), ResourceStrings.LookupString(-1790314659))

        End Try

    End Function

    ''' <summary>
    ''' Has no Try of its own. A property that throws, for example on a thread that exits during
    ''' enumeration, fails the enclosing process section through CreateStringProcesses' Catch.
    ''' </summary>
    Private Shared Function CreateStringThreads(ByVal theProcess As System.Diagnostics.Process) As String

        Dim getThreads As String = String.Empty
        Dim i As Integer = 0

        ' get thread information
        For Each objThread As System.Diagnostics.ProcessThread In theProcess.Threads

            ' Each thread gets its own header, and its keys carry its 1-based position, so the
            ' third thread's lines end in 3. Priority level and thread state are written as their
            ' integer values.
            getThreads &= _
                    FormatSectionHeader(ResourceStrings.LookupString(-1790316388) & (i + 1).ToString & ResourceStrings.LookupString(-1790316296)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316348) & (i + 1).ToString, objThread.Id, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790316332) & (i + 1).ToString, objThread.BasePriority, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790312655) & (i + 1).ToString, objThread.CurrentPriority, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790312689) & (i + 1).ToString, CType(objThread.PriorityLevel, Integer), ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790312597) & (i + 1).ToString, objThread.TotalProcessorTime.TotalMilliseconds, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790312627) & (i + 1).ToString, objThread.UserProcessorTime.TotalMilliseconds, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790312532) & (i + 1).ToString, objThread.PrivilegedProcessorTime.TotalMilliseconds, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790312555) & (i + 1).ToString, objThread.StartAddress.ToString, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790312466) & (i + 1).ToString, objThread.StartTime.ToString, ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790312506) & (i + 1).ToString, CType(objThread.ThreadState, Integer), ResourceStrings.LookupString(-1790314659)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790312485) & (i + 1).ToString, (Now - objThread.StartTime).TotalMilliseconds, ResourceStrings.LookupString(-1790314659))

            ' grab additional details IF thread is in a wait state
            If objThread.ThreadState = System.Diagnostics.ThreadState.Wait Then
                ' ProcessThread.WaitReason is valid only for a waiting thread and throws
                ' otherwise, so it is read only inside this check.
                getThreads &= FormatKeyValue(ResourceStrings.LookupString(-1790312907) & (i + 1).ToString, CType(objThread.WaitReason, Integer), ResourceStrings.LookupString(-1790314659))
            End If

            i += 1

        Next

        ' return trace to message
        Return getThreads

    End Function

    ''' <summary>
    ''' Writes the file name, arguments, domain and working directory, then every environment
    ''' variable as a numbered name line and value line. A Nothing field or value throws, and
    ''' CreateStringProcesses catches it.
    ''' </summary>
    Private Shared Function CreateStringProcessStartInfo(ByVal startInfo As System.Diagnostics.ProcessStartInfo) As String

        ' create return value
        Dim tmpString As String = _
                FormatKeyValue(ResourceStrings.LookupString(-1790312943), startInfo.FileName, ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790312858), startInfo.Arguments, ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790312834), startInfo.Domain, ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790312875), startInfo.WorkingDirectory, ResourceStrings.LookupString(-1790314659))

        ' iterate process environment variables
        Dim dataKey As Object, i As Integer = 0
        ' Numbering starts at 1 and follows whatever order the dictionary enumerates in, not a
        ' sorted order.
        For Each dataKey In startInfo.EnvironmentVariables.Keys
            tmpString &= FormatKeyValue(ResourceStrings.LookupString(-1790312779) & (i + 1).ToString, dataKey.ToString, ResourceStrings.LookupString(-1790314659))
            tmpString &= FormatKeyValue(ResourceStrings.LookupString(-1790312812) & (i + 1).ToString, startInfo.EnvironmentVariables(CStr(dataKey)).ToString, ResourceStrings.LookupString(-1790314659))
            i += 1
        Next

        ' return value to invoking method
        Return tmpString

    End Function

#End Region

#Region "Memory and Environment information"

    ''' <summary>
    ''' Passing 3 as decimalplaces selects FormatField's longer form, which writes the 3 between key
    ''' and value on every line of this section. MaxWorkingSet and MinWorkingSet are IntPtr values
    ''' converted to Integer; a value beyond the Integer range throws, and the section falls back to
    ''' one failure line.
    ''' </summary>
    Private Shared Function CreateStringMemory() As String

        Try

            ' retrieve essential computer and process information
            Dim m_computerInfo As New Microsoft.VisualBasic.Devices.ComputerInfo
            Dim m_process As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess

            ' write memory usage for app and machine
            Dim allMemoryUsage As String
            allMemoryUsage = _
                    FormatSectionHeader(ResourceStrings.LookupString(-1790312714)) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790312751), m_computerInfo.TotalPhysicalMemory, 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313171), m_computerInfo.AvailablePhysicalMemory, 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313203), m_computerInfo.TotalVirtualMemory, 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313114), m_computerInfo.AvailableVirtualMemory, 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313145), m_process.WorkingSet64, 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313055), CType(m_process.MaxWorkingSet, Integer), 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313025), CType(m_process.MinWorkingSet, Integer), 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313059), m_process.NonpagedSystemMemorySize64, 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313017), m_process.PagedSystemMemorySize64, 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313428), m_process.PagedMemorySize64, 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313460), m_process.PeakPagedMemorySize64, 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313357), m_process.VirtualMemorySize64, 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313387), m_process.PeakVirtualMemorySize64, 3) & _
                    FormatKeyValue(ResourceStrings.LookupString(-1790313286), m_process.PrivateMemorySize64, 3)

            Return allMemoryUsage

        Catch

            Return FormatKeyValue(ResourceStrings.LookupString(-1790312714), ResourceStrings.LookupString(-1790315914), ResourceStrings.LookupString(-1790314659))

        End Try

    End Function

    ''' <summary>
    ''' Collects the OS version string, the platform and boot mode as integers, the service pack,
    ''' the IsX64 result, the runtime version, the tick count and the machine name. Any exception,
    ''' including one from IsX64, yields a single failure line.
    ''' </summary>
    Private Shared Function CreateStringEnvironment() As String

        Dim allMessages As String

        Try

            allMessages = FormatSectionHeader(ResourceStrings.LookupString(-1790313316)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790313222), System.Environment.OSVersion.VersionString, ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790313262), CType(System.Environment.OSVersion.Platform, Integer), ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790313692), System.Environment.OSVersion.Version.ToString(), ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790313673), System.Environment.OSVersion.ServicePack, ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790313715), IsX64().ToString(), ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790313702), System.Environment.Version.ToString(), ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790313607), System.Environment.TickCount.ToString(), ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790313647), System.Environment.MachineName, ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790313566), CType(System.Windows.Forms.SystemInformation.BootMode, Integer), ResourceStrings.LookupString(-1790314659))

            Return allMessages

        Catch

            Return FormatKeyValue(ResourceStrings.LookupString(-1790313316), ResourceStrings.LookupString(-1790315914), ResourceStrings.LookupString(-1790314659))

        End Try
    End Function

#End Region

#Region "Hardware"

    ''' <summary>
    ''' Builds a machine fingerprint. Values from three WMI queries are appended to the OS version,
    ''' machine name, processor count, user domain, runtime version and user name, followed by
    ''' s_hardwareId, and the whole string is MD5-hashed. Any exception returns the initial
    ''' looked-up value, so CreateStringExceptionMessage tries again on the next report.
    ''' </summary>
    Private Shared Function CreateStringHardwareHash() As String

        Dim hardwareId As String
        Dim asciiEncoding As ASCIIEncoding
        Dim managementObj As ManagementObject
        Dim searcher As ManagementObjectSearcher
        Dim results As ManagementObjectCollection

        Try

            hardwareId = String.Empty
            asciiEncoding = New ASCIIEncoding
            managementObj = New ManagementObject

            searcher = New ManagementObjectSearcher(ResourceStrings.LookupString(-1790313550))
            results = searcher.Get
            For Each managementObj In results
                ' The first query keeps looking until some object gives a non-empty value; a
                ' Nothing property makes ToString throw, and the whole hash falls back.
                hardwareId = managementObj(ResourceStrings.LookupString(-1790313581)).ToString
                If hardwareId <> String.Empty Then
                    Exit For
                End If
            Next
            results.Dispose()
            searcher.Dispose()

            searcher = New ManagementObjectSearcher(ResourceStrings.LookupString(-1790313499))
            results = searcher.Get
            For Each managementObj In results
                hardwareId &= managementObj(ResourceStrings.LookupString(-1790313527)).ToString
                ' hardwareId usually already holds text from the first query here, so this test
                ' succeeds after the first object and only that object's value is appended; the
                ' same holds for the third query.
                If hardwareId <> String.Empty Then
                    Exit For
                End If
            Next
            results.Dispose()
            searcher.Dispose()

            searcher = New ManagementObjectSearcher(ResourceStrings.LookupString(-1790313513))
            results = searcher.Get
            For Each managementObj In results
                hardwareId &= managementObj(ResourceStrings.LookupString(-1790313925)).ToString
                If hardwareId <> String.Empty Then
                    Exit For
                End If
            Next
            results.Dispose()

            searcher.Dispose()
            searcher = Nothing
            managementObj.Dispose()
            managementObj = Nothing

            ' The concatenation order defines the fingerprint, so reordering or adding terms makes
            ' new hashes differ from earlier ones for the same machine; & converts ProcessorCount
            ' to text.
            Return ComputeMd5Hash(System.Environment.OSVersion.ToString & _
                                  System.Environment.MachineName & _
                                  System.Environment.ProcessorCount & _
                                  System.Environment.UserDomainName & _
                                  System.Environment.Version.ToString & _
                                  System.Environment.UserName & _
                                  hardwareId & _
                                  s_hardwareId)

        Catch

            Return ResourceStrings.LookupString(-1790314831)

        End Try

    End Function

    ''' <summary>
    ''' Produces an outer heading, then a section with the same property from the first result of
    ''' the same query that the hardware hash uses first, then a second section filled by
    ''' GetHardwareDetails. GetHardwareDetails has no Try, so its exceptions also end here as one
    ''' failure line.
    ''' </summary>
    Private Shared Function CreateStringHardware() As String

        Dim managementObj As ManagementObject
        Dim searcher As ManagementObjectSearcher
        Dim results As ManagementObjectCollection
        Dim allHardware As String

        Try

            managementObj = New ManagementObject
            searcher = New ManagementObjectSearcher(ResourceStrings.LookupString(-1790313550))
            results = searcher.Get

            allHardware = FormatSectionHeader(ResourceStrings.LookupString(-1790313973))
            For Each managementObj In results
                allHardware &= FormatKeyValue(ResourceStrings.LookupString(-1790313888), managementObj(ResourceStrings.LookupString(-1790313581)).ToString, ResourceStrings.LookupString(-1790314659))
                ' Exit For keeps only the first object, even when its value is empty.
                Exit For
            Next
            results.Dispose()

            searcher.Dispose()
            searcher = Nothing
            managementObj.Dispose()
            managementObj = Nothing

            ' GetHardwareDetails returns Object, and & converts it to text.
            allHardware = allHardware & (FormatSectionHeader(ResourceStrings.LookupString(-1790313864)) & GetHardwareDetails())

            Return FormatSectionHeader(ResourceStrings.LookupString(-1790313900)) & allHardware

        Catch

            Return FormatKeyValue(ResourceStrings.LookupString(-1790313900), ResourceStrings.LookupString(-1790315914), ResourceStrings.LookupString(-1790314659))

        End Try

    End Function

    ''' <summary>
    ''' Uses only the first result of its query and, as a side effect, stores one of its properties
    ''' in s_hardwareId for the hardware hash. With no results it returns an empty string and leaves
    ''' s_hardwareId unchanged.
    ''' </summary>
    Private Shared Function GetHardwareDetails() As Object

        Dim details As String = String.Empty
        Dim managementObj As New ManagementObject
        Dim searcher As New ManagementObjectSearcher(ResourceStrings.LookupString(-1790313807))
        Dim results As ManagementObjectCollection = searcher.Get

        For Each managementObj In results
            s_hardwareId = managementObj(ResourceStrings.LookupString(-1790313835)).ToString
            details = FormatKeyValue(ResourceStrings.LookupString(-1790313753), s_hardwareId, ResourceStrings.LookupString(-1790314659)) & _
                      FormatKeyValue(ResourceStrings.LookupString(-1790313736), managementObj(ResourceStrings.LookupString(-1790313772)).ToString, ResourceStrings.LookupString(-1790314659)) & _
                      FormatKeyValue(ResourceStrings.LookupString(-1790314202), managementObj(ResourceStrings.LookupString(-1790314235)).ToString, ResourceStrings.LookupString(-1790314659)) & _
                      FormatKeyValue(ResourceStrings.LookupString(-1790314218), managementObj(ResourceStrings.LookupString(-1790314131)).ToString, ResourceStrings.LookupString(-1790314659)) & _
                      FormatKeyValue(ResourceStrings.LookupString(-1790314122), managementObj(ResourceStrings.LookupString(-1790314158)).ToString, ResourceStrings.LookupString(-1790314659))
            Exit For
        Next
        results.Dispose()

        searcher.Dispose()
        searcher = Nothing
        managementObj.Dispose()
        managementObj = Nothing

        Return details

    End Function

    ''' <summary>
    ''' Hashes the exception's stack trace text. A Nothing trace makes Encoding.GetBytes throw, and
    ''' the initial looked-up value is returned instead.
    ''' </summary>
    Private Shared Function CreateStringStackHash(ByVal stackTrace As String) As String

        Try
            Return ComputeMd5Hash(stackTrace)
        Catch
            Return ResourceStrings.LookupString(-1790314831)
        End Try

    End Function

    ''' <summary>
    ''' Return the MD5 hash string for a text
    ''' </summary>
    Public Shared Function ComputeMd5Hash(ByVal value As String) As String

        ' MD5 produces a 16-byte digest. Each byte is formatted with a looked-up format string,
        ' lowercased and appended in order, so equal input text always yields an equal string. A
        ' Nothing value throws.
        Dim md5 As New MD5CryptoServiceProvider
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(value)
        bytes = md5.ComputeHash(bytes)

        Dim sb As New StringBuilder
        For Each b As Byte In bytes
            sb.Append(b.ToString(ResourceStrings.LookupString(-1790314070)).ToLower)
        Next

        Return sb.ToString

    End Function

#End Region

#Region "Is64bit Util"

    ''' <summary>
    ''' Returns True if any of three checks holds: a looked-up environment variable is non-empty,
    ''' the lowercased location of some loaded assembly contains a looked-up substring, or
    ''' IntPtr.Size is above 4, meaning the current process itself runs as 64-bit.
    ''' </summary>
    Private Shared Function IsX64() As Boolean

        Dim x64 As Boolean = False

        If Not String.IsNullOrEmpty(System.Environment.GetEnvironmentVariable(ResourceStrings.LookupString(-1790314059))) Then
            x64 = True
        End If

        If Not x64 Then
            ' Runs only when the variable check found nothing. Assembly.Location throws
            ' NotSupportedException for dynamic assemblies, and that exception fails the
            ' environment section through CreateStringEnvironment's Catch.
            For Each assembly As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies
                If assembly.Location.ToLower.Contains(ResourceStrings.LookupString(-1790314099)) Then
                    x64 = True
                    Exit For
                End If
            Next
        End If

        ' Checked even after an earlier match; it can only turn the result True, never back to
        ' False.
        If IntPtr.Size > 4 Then
            x64 = True
        End If

        Return x64

    End Function

#End Region

#Region "Timing Utilities"

    ' implement API to expose hi-res timers
    Public Shared Sub StartTimer(ByVal name As String)

        ' check to see if this is the first time creating this timer
        If Not s_timers.Contains(name) Then
            ' Passing Nothing for both before and after appends at the end, which fixes the order
            ' CreateStringTimers reports in.
            s_timers.Add(New OperationTimer(name), name, Nothing, Nothing)
        End If

        ' start the timer
        Dim tmptimers As OperationTimer = CType(s_timers(name), OperationTimer)
        ' Stopwatch.Start on a running stopwatch changes nothing, so a second StartTimer before
        ' StopTimer keeps measuring from the first start.
        tmptimers.Start()

    End Sub

    ' implement API to expose hi-res timers
    Public Shared Sub StopTimer(ByVal name As String)

        ' Unknown names are ignored. For a timer that is not running, RecordElapsed still counts a
        ' sample, with zero ticks because the timer was reset after its previous stop.
        If s_timers.Contains(name) Then
            Dim tmptimers As OperationTimer = CType(s_timers(name), OperationTimer)
            tmptimers.RecordElapsed()
        End If

    End Sub

    ' implement API to expose hi-res timers
    Public Shared Function GetTimerReport(ByVal name As String) As String

        If s_timers.Contains(name) Then
            Dim tmptimer As OperationTimer = CType(s_timers(name), OperationTimer)
            Return tmptimer.GetStatistics
        End If

        ' Unknown names get a fixed looked-up text instead of an error.
        Return ResourceStrings.LookupString(-1790314081)

    End Function

#End Region

#Region "Report Error"

    ' log the report and transmit it to the reporting service
    Private Shared Sub SubmitError(ByVal exception As Exception, ByVal versionActual As String)

        ' Stays empty unless the report is built below, which happens only when logging or sending
        ' is on.
        Dim exceptionReport As String = String.Empty

        ' raise local application handler
        Try
            ' Pre-report callbacks run only on this path, so a declined consent dialog skips them.
            If s_preReportCallbacks IsNot Nothing Then
                s_preReportCallbacks.Invoke()
            End If
        Catch

        End Try

        ' retrieve all exception information and write it to the log
        If s_logToFile Or s_sendReport Then
            ' Log checks s_logToFile itself, so with sending on and logging off the report is
            ' built but not written. Building it also fixes the stack and hardware hashes that the
            ' payload carries.
            exceptionReport = CreateStringExceptionMessage(exception)
            Log(ResourceStrings.LookupString(-1790315716) & versionActual & ResourceStrings.LookupString(-1790315723) & exceptionReport)
        End If

        ' see if we are sending reports
        If s_sendReport Then

            ' Kept so that a filter that throws midway cannot leave a half-edited report: the copy
            ' is restored and sending goes on.
            Dim copyReport As String = exceptionReport

            Try
                ' let the application change the report before it is sent
                If s_reportFilters IsNot Nothing Then
                    ' Passed ByRef, so each filter in the chain can replace exceptionReport and
                    ' the next filter sees the replacement.
                    s_reportFilters.Invoke(exceptionReport)
                End If
            Catch
                exceptionReport = copyReport
            End Try

            ApplicationErrorStartWebService(BuildPayload(exceptionReport))

        End If

    End Sub

    ''' <summary>
    ''' Starts with a looked-up leading marker and joins the application id, build number, customer
    ''' name, customer email, application version, hardware hash and stack hash with a looked-up
    ''' separator. The report goes last, Base64-encoded from UTF-8; only the report is encoded, and
    ''' the other fields go in as they are.
    ''' </summary>
    Private Shared Function BuildPayload(ByVal report As String) As String

        Dim UTF8Unicode As New UTF8Encoding

        Return ResourceStrings.LookupString(-1790314045) & s_applicationId & _
               ResourceStrings.LookupString(-1790314036) & CStr(s_buildNumber) & _
               ResourceStrings.LookupString(-1790314036) & s_customerName & _
               ResourceStrings.LookupString(-1790314036) & s_customerEmail & _
               ResourceStrings.LookupString(-1790314036) & s_applicationVersion & _
               ResourceStrings.LookupString(-1790314036) & s_hardwareHash & _
               ResourceStrings.LookupString(-1790314036) & s_stackHash & _
               ResourceStrings.LookupString(-1790314036) & Convert.ToBase64String(UTF8Unicode.GetBytes(report))

    End Function

    ''' <summary>
    ''' Treats the caller's text as a report, so it is Base64-encoded into the same envelope. Unlike
    ''' SubmitError, it skips report filters, but the text still passes through payload filters.
    ''' </summary>
    Public Shared Sub SendPayload(ByVal payload As String)
        ApplicationErrorStartWebService(BuildPayload(payload))
    End Sub

    ' post the payload to the reporting service
    Private Shared Sub ApplicationErrorStartWebService(ByVal myInput As String)

        ' Get a Uri object for the reporting service
        Dim myUri As New Uri(s_reportUrl)

        ' The Uri above is built before any Try, so an invalid s_reportUrl throws out of this
        ' method; on the crash path, ShowException's Catch logs it.
        Dim UTF8Unicode As New UTF8Encoding

        ' Restored below if a payload filter throws, so a half-applied edit is not sent.
        Dim copyMyInput As String = myInput

        Try

            ' let the application change the payload before it is sent
            If s_payloadFilters IsNot Nothing Then
                ' Passed ByRef, so each payload filter can replace myInput and the next filter
                ' sees the result.
                s_payloadFilters.Invoke(myInput)
            End If

        Catch

            myInput = copyMyInput

        End Try

        ' see if the payload is still well formed
        If Left(myInput, 4) <> ResourceStrings.LookupString(-1790314045) Then
            ' Exits without sending or logging when the first four characters no longer match the
            ' marker that BuildPayload puts at the front, for instance after a payload filter
            ' rewrote the start.
            Exit Sub
        End If

        ' The payload follows a looked-up field prefix. EscapeDataString percent-encodes every
        ' non-ASCII and reserved character, so the escaped part is pure ASCII; with an ASCII
        ' prefix, SendThis.Length equals the number of bytes written, which ContentLength relies
        ' on.
        Dim SendThis As String = ResourceStrings.LookupString(-1790314028) & Uri.EscapeDataString(myInput)

        ' Create the webrequest to the reporting service
        Dim myWebRequest As HttpWebRequest = CType(WebRequest.Create(myUri), HttpWebRequest)

        ' turn off keep alive to reduce packet flow
        myWebRequest.KeepAlive = False
        ' HTTP/1.0 without keep-alive closes the connection after this one request. The 10000 ms
        ' Timeout set next limits both GetRequestStream and GetResponse to 10 seconds.
        myWebRequest.ProtocolVersion = HttpVersion.Version10

        ' set timeout to reduce load on the web server
        myWebRequest.Timeout = 10000

        myWebRequest.Method = ResourceStrings.LookupString(-1790314463)

        myWebRequest.ContentType = ResourceStrings.LookupString(-1790314454)

        ' set the length of the request body
        myWebRequest.ContentLength = SendThis.Length

        ' A failure to connect or write is logged with its own looked-up prefix, different from
        ' the one used for response failures, and ends the method without calling GetResponse.
        Try

            ' Get the request stream 
            Using myRequestStream As System.IO.Stream = myWebRequest.GetRequestStream

                ' Encode the data we want to post
                Dim DataBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(SendThis)

                ' write the encoded data to the stream
                myRequestStream.Write(DataBuffer, 0, DataBuffer.Length)

            End Using

        Catch ex As Exception

            ' log to file
            Log(ResourceStrings.LookupString(-1790314478) & ex.GetType.ToString & ResourceStrings.LookupString(-1790314382) & ex.Message & ResourceStrings.LookupString(-1790315659) & ex.StackTrace & ResourceStrings.LookupString(-1790315723))
            Exit Sub

        End Try

        ' GetResponse completes the request. The body is never read, and an error status or
        ' timeout arrives as a WebException that is only logged.
        Try

            ' if we are here... the message was transmitted... no need to read the stream
            Using myHttpWebResponse As HttpWebResponse = CType(myWebRequest.GetResponse(), HttpWebResponse)
            End Using

        Catch ex As Exception

            ' log to file
            Log(ResourceStrings.LookupString(-1790314418) & ex.GetType.ToString & ResourceStrings.LookupString(-1790314382) & ex.Message & ResourceStrings.LookupString(-1790315659) & ex.StackTrace & ResourceStrings.LookupString(-1790315723))

        End Try

    End Sub

#End Region

#Region "Formatting"

    ''' <summary>
    ''' Reports at most ten timers, in the order they were added, so with twelve timers only the
    ''' first ten appear. With no timers, the section is just its header.
    ''' </summary>
    Private Shared Function CreateStringTimers() As String

        ' define string to store return data
        Dim allTimerInformation As String = String.Empty

        ' throttle the amount of checkpoint data we log...
        Const maxCheckpointData As Long = 10
        Dim checkPointDataSize As Long

        Try

            ' get timer information
            If s_timers.Count <> 0 Then

                Dim a As OperationTimer
                For Each a In s_timers
                    checkPointDataSize += 1
                    allTimerInformation &= a.GetStatistics() & ResourceStrings.LookupString(-1790315723)

                    ' break if we are over the limit
                    If checkPointDataSize >= maxCheckpointData Then
                        Exit For
                    End If
                Next

            End If

            ' return to invoking method
            Return FormatSectionHeader(ResourceStrings.LookupString(-1790314319)) & allTimerInformation

        Catch

            Return FormatKeyValue(ResourceStrings.LookupString(-1790314351), ResourceStrings.LookupString(-1790315914), ResourceStrings.LookupString(-1790314659))

        End Try

    End Function

    ''' <summary>
    ''' Spaces in the heading become underscores before it is wrapped in the looked-up opening and
    ''' closing text, so "Memory Usage" is written as Memory_Usage.
    ''' </summary>
    Public Shared Function FormatSectionHeader(ByVal subHeading As String) As String
        subHeading = subHeading.Replace(" "c, "_"c)
        Return ResourceStrings.LookupString(-1790314255) & subHeading & ResourceStrings.LookupString(-1790314244)
    End Function

    ''' <summary>
    ''' Appends the looked-up line terminator to FormatField's output; every key-value line of the
    ''' report is built through here.
    ''' </summary>
    Public Shared Function FormatKeyValue(ByVal key As String, ByVal value As String, ByVal decimalplaces As String) As String

        ' build report line
        Return FormatField(key, value, decimalplaces) & ResourceStrings.LookupString(-1790315723)

    End Function

    ''' <summary>
    ''' Spaces in the key become underscores. When decimalplaces equals a looked-up sentinel, the
    ''' short form is used; any other text, such as the 3 from CreateStringMemory, is written
    ''' between key and value. The value is escaped, and a Nothing key or value throws, which the
    ''' calling section's Catch handles.
    ''' </summary>
    Public Shared Function FormatField(ByVal key As String, ByVal value As String, ByVal decimalplaces As String) As String

        key = key.Replace(" "c, "_"c)

        If decimalplaces = ResourceStrings.LookupString(-1790314659) Then
            Return ResourceStrings.LookupString(-1790314255) & key & ResourceStrings.LookupString(-1790314287) & EscapeStringValueCore(value) & ResourceStrings.LookupString(-1790314280)
        End If

        Return ResourceStrings.LookupString(-1790314255) & key & ResourceStrings.LookupString(-1790318811) & decimalplaces & ResourceStrings.LookupString(-1790314287) & EscapeStringValueCore(value) & ResourceStrings.LookupString(-1790314280)

    End Function

    ''' <summary>
    ''' Applies five looked-up replacements in sequence. Each later Replace sees the output of the
    ''' earlier ones, so their order matters.
    ''' </summary>
    Private Shared Function EscapeStringValueCore(ByVal value As String) As String

        Return value.Replace(ResourceStrings.LookupString(-1790318799), ResourceStrings.LookupString(-1790318791)) _
                    .Replace(ResourceStrings.LookupString(-1790318846), ResourceStrings.LookupString(-1790318838)) _
                    .Replace(ResourceStrings.LookupString(-1790318825), ResourceStrings.LookupString(-1790318817)) _
                    .Replace(ResourceStrings.LookupString(-1790318741), ResourceStrings.LookupString(-1790318733)) _
                    .Replace(ResourceStrings.LookupString(-1790318722), ResourceStrings.LookupString(-1790318778))

    End Function

#End Region

#Region "Nested types"

    ''' <summary>
    ''' A Stopwatch that keeps running statistics over repeated measurements. RecordElapsed folds
    ''' each finished interval into the total, count, average, minimum, maximum and last value, and
    ''' GetStatistics turns those tick counts into milliseconds.
    ''' </summary>
    Private NotInheritable Class OperationTimer
        Inherits Stopwatch

        'set fields to hold ticks
        Private tickstotal, ticksmin, ticksmax, ticksavg, ticks, cnt As Long
        Private m_name As String

        Public Sub New(ByVal name As String)

            m_name = name

        End Sub

        Public Function GetLabel() As String

            Dim name As String = m_name
            Return name

        End Function

        Public Sub SetLabel(ByVal name As String)

            m_name = name

        End Sub

        ''' <summary>
        ''' Example with samples of 100, 40 and 70 ticks: total 210, count 3, average 70, minimum
        ''' 40, maximum 100, last 70. Reset at the end zeroes the elapsed time, so each interval is
        ''' measured on its own.
        ''' </summary>
        Public Sub RecordElapsed()

            'store ticks
            [Stop]()

            ' ElapsedTicks counts raw Stopwatch ticks, not TimeSpan ticks, which is why
            ' GetStatistics divides by Stopwatch.Frequency.
            tickstotal = tickstotal + ElapsedTicks

            'increment counter
            cnt += 1

            'set ticks average
            ticksavg = (tickstotal \ cnt)

            'set minimum ticks
            If ticksmin > ElapsedTicks Or ticksmin = Nothing Then

                ' ticksmin starts at zero, which the = Nothing test treats as unset, so the first
                ' sample always sets it. A sample of zero ticks leaves it looking unset, and the
                ' next sample then replaces it even if larger.
                ticksmin = ElapsedTicks

            End If

            'set maximum ticks
            If ticksmax < ElapsedTicks Then

                ticksmax = ElapsedTicks

            End If

            'set current ticks
            ticks = ElapsedTicks

            'release the timer resources
            Reset()

        End Sub

        ' return the statistics for the checkpoint
        Public Function GetStatistics() As String

            ' Each value is ticks times 1000 divided by Stopwatch.Frequency, giving milliseconds
            ' that FormatNumber rounds to four decimals in the current culture. At a frequency of
            ' 10,000,000, an average of 25,000 ticks prints as 2.5000. Before any RecordElapsed,
            ' all four values are zero.
            Dim tmpResult As String = FormatSectionHeader(ResourceStrings.LookupString(-1790314640)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790314682), m_name, ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790314587), FormatNumber((1000 * (ticksavg)) / System.Diagnostics.Stopwatch.Frequency, 4, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault), ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790314563), FormatNumber((1000 * (ticksmin)) / System.Diagnostics.Stopwatch.Frequency, 4, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault), ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790314607), FormatNumber((1000 * (ticksmax)) / System.Diagnostics.Stopwatch.Frequency, 4, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault), ResourceStrings.LookupString(-1790314659)) & _
                FormatKeyValue(ResourceStrings.LookupString(-1790314523), FormatNumber((1000 * (ticks)) / System.Diagnostics.Stopwatch.Frequency, 4, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault), ResourceStrings.LookupString(-1790314659))

            ' return checkpoint information to invoking method
            Return tmpResult

        End Function

    End Class

    ' turns failed assertions into exceptions and swallows trace output
    Private NotInheritable Class ThrowingTraceListener
        Inherits TraceListener

        ''' <summary>
        ''' Throws from inside Trace.Fail or a failed Debug.Assert, so the assertion surfaces as an
        ''' ordinary exception at the call site and, if nothing catches it, reaches the crash
        ''' handlers.
        ''' </summary>
        Public Overrides Sub Fail(ByVal message As String)
            Dim ex As New Exception(ResourceStrings.LookupString(-1790314715) & message)
            Throw ex
        End Sub

        Public Overrides Sub Fail(ByVal message As String, ByVal detailMessage As String)
            Dim ex As New Exception(ResourceStrings.LookupString(-1790314715) & message & ResourceStrings.LookupString(-1790314736) & detailMessage)
            Throw ex
        End Sub

        ''' <summary>
        ''' Write and WriteLine discard their text; with this as the only listener, ordinary trace
        ''' output goes nowhere.
        ''' </summary>
        Public Overrides Sub Write(ByVal message As String)
        End Sub

        Public Overrides Sub WriteLine(ByVal message As String)
        End Sub

    End Class

    Public Delegate Sub ErrorCallback()
    Public Delegate Sub ExitCallback()
    ''' <summary>
    ''' ByRef lets a report filter replace the report text; SubmitError restores the original if the
    ''' filter throws.
    ''' </summary>
    Public Delegate Sub ReportFilter(ByRef report As String)
    Public Delegate Sub CrashCallback()
    ''' <summary>
    ''' ByRef lets a payload filter replace the envelope; ApplicationErrorStartWebService restores
    ''' it on an exception and checks the leading marker afterwards.
    ''' </summary>
    Public Delegate Sub PayloadFilter(ByRef payload As String)
    Public Delegate Sub PreReportCallback()

#End Region

End Class
