''' <summary>
''' The object that DiskIpcModule.CreateChannel publishes on the IPC channel. Remoting and the
''' module share the one instance that Instance gives.
''' </summary>
Friend NotInheritable Class CommChannelImpl
    Inherits MarshalByRefObject

    Private Shared sInstance As CommChannelImpl

    Friend Shared Function Instance() As CommChannelImpl
        If sInstance Is Nothing Then sInstance = New CommChannelImpl
        Return sInstance
    End Function

End Class
