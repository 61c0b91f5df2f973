''' <summary>
''' Gives the rest of the program a single call that returns the default settings instance.
''' </summary>
<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
Friend Module SettingsProvider

    Friend Function GetSettings() As SmartTest.My.MySettings
        Return SmartTest.My.MySettings.Default
    End Function

End Module
