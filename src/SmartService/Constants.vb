Friend Module Constants

    ''' <summary>
    ''' The disk that stands for no disk.
    ''' </summary>
    Friend Function EmptyDisk() As DiskAccess.DiskBase
        Return New Volumes.VolumeDisk()
    End Function

End Module
