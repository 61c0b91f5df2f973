Friend Module BuildInfo

    ''' <summary>
    ''' Build number of the application relative to build 4200
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function GetBuildNumber() As Integer
        ' Build 4250 gives 50. Builds below 4200 give negative numbers.
        Return My.Application.Info.Version.Build - 4200
    End Function
End Module
