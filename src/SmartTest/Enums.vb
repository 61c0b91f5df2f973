''' <summary>
''' Declares three small enumerations: byte order, licence status and storage scope.
''' </summary>
Friend Enum ByteOrder
    BigEndian
    LittleEndian
End Enum

Friend Enum LicenseStatus
    TrialActive
    TrialExpired
    FullActive
    FullExpired
End Enum

Friend Enum StorageScope
    User
    Machine
End Enum
