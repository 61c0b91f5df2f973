Friend Module U
    ''' <summary>
    ''' The name of the disk mutex. SmartTest and SmartService both open the mutex by this name.
    ''' </summary>
    Friend Const GY As String = "Global\SmartTestDiskMutex"
End Module
