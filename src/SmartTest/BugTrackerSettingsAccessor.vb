''' <summary>
''' Returns the shared default settings instance through one module function callable without the
''' module name.
''' </summary>
<Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Module BugTrackerSettingsAccessor

    Friend Function GetSettings() As Global.SmartTest.My.MySettings
        Return Global.SmartTest.My.MySettings.Default
    End Function

End Module
