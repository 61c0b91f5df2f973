''' <summary>
''' Gives the assembly version's build component minus 4200 as the build number.
''' </summary>
Module VersionInfo
    Friend Function GetBuildNumber() As Integer
        Return My.Application.Info.Version.Build - 4200
    End Function

End Module
