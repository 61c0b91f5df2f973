Partial Module DiskAccess

    Friend Enum DiskStatus
        Unknown
        Healthy
        FailurePredicted
        Success
        MildError
        TotalError
        File
    End Enum

    ''' <summary>
    ''' The values are the indexes of the disk list's groups, in this order.
    ''' </summary>
    Friend Enum DiskFormat
        Device
        Volume
        Unknown
        Unformatted
        Formatted
    End Enum

    Partial Friend MustInherit Class DiskBase
        Friend Enum DiskMediaType
            Unknown = 0
            SolidState
            Rotational
            Removable
            Virtual
        End Enum
    End Class

End Module
