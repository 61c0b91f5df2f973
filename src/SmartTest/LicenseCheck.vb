Partial Friend Module LicenseManager

    ''' <summary>
    ''' Evaluates the licence: a saved serial number that validaserialnumber accepts gives
    ''' FullActive, a saved registration flag without one gives FullExpired, and otherwise the trial
    ''' runs from the first execution date, which is kept in PersistentStore from the first run on.
    ''' </summary>
    Friend Sub hq()
        Dim machine As Microsoft.Win32.RegistryKey
        machine = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ResourceStrings.LookupString(-1790319877))
        Dim serialnumber As UInt64 = 0
        UInt64.TryParse(CStr(machine.GetValue(ResourceStrings.LookupString(-1790319919), String.Empty)), serialnumber)
        If validaserialnumber(serialnumber) Then
            State = LicenseStatus.FullActive
            RegisteredCode = serialnumber
            SaveRegistrationFlag(True)
        ElseIf tienesn() Then
            State = LicenseStatus.FullExpired
        Else
            Dim firstdate As Object = PersistentStore.GetValue("FirstExecutionDate", StorageScope.Machine)
            If firstdate Is Nothing Then
                firstdate = Now
                PersistentStore.SetValue("FirstExecutionDate", StorageScope.Machine, firstdate)
            End If
            msFistExecutionDate = CDate(firstdate)
            If daysoftrial() > 0 Then
                State = LicenseStatus.TrialActive
            Else
                State = LicenseStatus.TrialExpired
            End If
        End If
    End Sub

End Module
