Partial Friend Module LicenseManager
    ''' <summary>
    ''' Set by Register only after a serial passes validaserialnumber and has been written to the
    ''' registry.
    ''' </summary>
    Friend State As LicenseStatus = LicenseStatus.TrialActive

    Friend RegisteredCode, PendingCode As UInt64
    ''' <summary>
    ''' Taken when the module initializes, so daysoftrial counts the trial from that moment.
    ''' </summary>
    Private msFistExecutionDate As DateTime = Now
    Friend ActiveColor As Drawing.Color = Drawing.Color.DarkGreen
    Friend WarningColor As Drawing.Color = Drawing.Color.DarkOrange
    Friend ExpiredColor As Drawing.Color = Drawing.Color.Red

    ''' <summary>
    ''' The two active states give True and the two expired ones False; any other value fails the
    ''' assertion and then returns the Boolean default, False.
    ''' </summary>
    Friend Function IsAllowed() As Boolean
        Select Case State
            Case LicenseStatus.TrialActive, LicenseStatus.FullActive
                Return True
            Case LicenseStatus.TrialExpired, LicenseStatus.FullExpired
                Return False
        End Select
        Trace.Assert(False)
    End Function

    ''' <summary>
    ''' Applies digit rules to the lowest twelve decimal digits; higher digits are ignored, and
    ''' digits a short number lacks count as zero.
    ''' </summary>
    Private Function validaserialnumber(ByVal serialnumber As UInt64) As Boolean
        If serialnumber = 0 Then Return False

        Dim por1, por10, por100, por1000, por10000, por100000, por1000000,
            por10000000, por100000000, por1000000000, por10000000000, por100000000000 As Integer

        ' Each step takes the units digit and then drops it: por1 is the units digit, por10 the
        ' tens digit, and so on up to the twelfth digit.
        por1 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10

        por10 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10

        por100 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10

        por1000 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10
        por10000 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10

        por100000 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10

        por1000000 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10

        por10000000 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10

        por100000000 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10

        por1000000000 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10

        por10000000000 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10

        por100000000000 = Convert.ToInt32(serialnumber Mod 10)
        serialnumber \= 10

        ' Requiring these digits to be nonzero also keeps the next two divisions from dividing by
        ' zero.
        If por1000000 = 0 Then Return False
        If por10000 = 0 Then Return False
        If por10 = 0 Then Return False
        If por1 = 0 Then Return False

        ' The ninth digit must be a multiple of the tens digit: with a tens digit of 3, a ninth
        ' digit of 6 or 0 passes and 7 fails.
        If por100000000 Mod por10 <> 0 Then Return False

        ' Integer division, so the eighth digit must be at least twice the fifth: 9 \ 4 = 2
        ' passes, 7 \ 4 = 1 fails.
        If por10000000 \ por10000 < 2 Then Return False

        ' The tenth digit must differ from the eleventh, ninth and eighth digits.
        If por10000000000 = por1000000000 Then Return False
        If por1000000000 = por100000000 Then Return False
        If por1000000000 = por10000000 Then Return False

        ' The seventh digit must be at least the fifth plus the sixth: 8 with 3 + 5 passes, 8 with
        ' 4 + 5 fails.
        If por1000000 - por100000 - por10000 < 0 Then Return False

        'Si hemos llegado aquí, es válida
        Return True

    End Function

    ''' <summary>
    ''' Writes nothing if validation fails and never changes State; a registry exception propagates
    ''' before RegisteredCode is assigned.
    ''' </summary>
    Public Function Register(ByVal serialnumber As UInt64) As Boolean
        If Not validaserialnumber(serialnumber) Then Return False
        Dim machine As Microsoft.Win32.RegistryKey
        machine = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ResourceStrings.LookupString(-1790319877))
        machine.SetValue(ResourceStrings.LookupString(-1790319919), serialnumber.ToString)
        RegisteredCode = serialnumber
        Return True
    End Function

    ''' <summary>
    ''' True only when the flag value is a string equal to the text SaveRegistrationFlag writes for
    ''' True; a missing value raises inside the Try and the swallowed exception gives False.
    ''' </summary>
    Private Function tienesn() As Boolean
        Dim machine As Microsoft.Win32.RegistryKey
        machine = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ResourceStrings.LookupString(-1790319877))

        Try
            If (machine.GetValueKind(ResourceStrings.LookupString(-1790319911)) <> Microsoft.Win32.RegistryValueKind.String) Then
                Throw New System.Exception(ResourceStrings.LookupString(-1790320351))
            End If
            If machine.GetValue(ResourceStrings.LookupString(-1790319911)) = ResourceStrings.LookupString(-1790320342) Then Return True
        Catch
        End Try
        Return False

    End Function

    Friend Sub SaveRegistrationFlag(ByVal act As Boolean)
        Dim machine As Microsoft.Win32.RegistryKey
        machine = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ResourceStrings.LookupString(-1790319877))
        Dim v As String = ResourceStrings.LookupString(-1790314831)
        If act Then v = ResourceStrings.LookupString(-1790320342)
        machine.SetValue(ResourceStrings.LookupString(-1790319911), v)
    End Sub

    Friend Sub Reserved()

    End Sub

    ''' <summary>
    ''' Ten minus the elapsed days, rounded by CInt and clamped to 0..10: after 3.4 days, 6.6
    ''' becomes 7; after 12 days, -2 becomes 0.
    ''' </summary>
    Private Function daysoftrial() As Integer
        Dim days As Double = 10.0
        Dim today As Date = Now
        Dim sp As TimeSpan = today.Subtract(msFistExecutionDate)
        Dim res As Integer = CInt(days - sp.TotalDays)
        If res < 0 Then Return 0
        If res > 10 Then Return 10
        Return res
    End Function

    Friend Function GetStatusText() As String
        Dim foot As Drawing.Color = Drawing.Color.AliceBlue
        Dim res As String = String.Empty
        GetStatus(res, foot)
        Return res
    End Function
    ''' <summary>
    ''' footcolor keeps the caller's value if State matches no case; FullActive sets no text, so
    ''' only the separator reaches Trim.
    ''' </summary>
    Friend Sub GetStatus(ByRef marca As String, ByRef footcolor As Drawing.Color)
        Dim msStatus, msStatusDetail As String
        msStatus = String.Empty
        msStatusDetail = String.Empty
        Select Case State
            Case LicenseStatus.TrialActive
                msStatus = ResourceStrings.LookupString(-1790320382)
                If daysoftrial() = 1 Then
                    msStatusDetail = ResourceStrings.LookupString(-1790320363)
                Else
                    msStatusDetail = String.Format(ResourceStrings.LookupString(-1790320284), daysoftrial)
                End If
                footcolor = ActiveColor
            Case LicenseStatus.TrialExpired
                msStatus = ResourceStrings.LookupString(-1790320264)
                msStatusDetail = ResourceStrings.LookupString(-1790320305)
                footcolor = WarningColor
            Case LicenseStatus.FullActive
                footcolor = ActiveColor
            Case LicenseStatus.FullExpired
                msStatus = ResourceStrings.LookupString(-1790320219)
                msStatusDetail = ResourceStrings.LookupString(-1790320305)
                footcolor = WarningColor
        End Select
        ' A non-empty result gets the separator prefixed once more.
        marca = (msStatus & ResourceStrings.LookupString(-1790315723) & msStatusDetail).Trim
        If marca <> String.Empty Then marca = ResourceStrings.LookupString(-1790315723) & marca
    End Sub

    ''' <summary>
    ''' Agrees with IsAllowed on the four states, but any other value gives False without an
    ''' assertion.
    ''' </summary>
    Friend Function IsActive() As Boolean
        Dim res As Boolean = (State = LicenseStatus.FullActive) Or (State = LicenseStatus.TrialActive)
        Return res
    End Function

End Module
