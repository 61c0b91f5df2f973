Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Runtime.Remoting
Imports System.Runtime.Serialization.Formatters

Partial Module DiskIpcModule

    ''' <summary>
    ''' Holds the instance fetched in CreateChannel and stays Nothing until CreateChannel has run.
    ''' </summary>
    Private comChannel As CommChannelImpl

    Friend Sub CreateChannel()

        ' Create the IpcChannel with the given name and priority 
        Dim props As Collections.IDictionary = New Collections.Hashtable()
        ' This value is the same string that is later passed as the object URI when the service
        ' type is registered.
        props.Item(ResourceStrings.LookupString(-1790316974)) = ResourceStrings.LookupString(-1790315028)
        ' The key set on the line above is reused here as a value.
        props.Item(ResourceStrings.LookupString(-1790316956)) = ResourceStrings.LookupString(-1790316974)
        props.Item(ResourceStrings.LookupString(-1790316940)) = 100
        Dim sinkProvider As New BinaryServerFormatterSinkProvider
        ' Low limits which types the binary formatter will deserialize from incoming calls.
        sinkProvider.TypeFilterLevel = System.Runtime.Serialization.Formatters.TypeFilterLevel.Low
        ' Passing Nothing as the client provider leaves the client side with the default sinks.
        Dim chan As New IpcChannel(props, Nothing, sinkProvider)

        ' False registers the channel without requesting channel security.
        ChannelServices.RegisterChannel(chan, False)
        comChannel = CommChannelImpl.Instance()

        ' Register the service with the channel.
        RemotingConfiguration.RegisterWellKnownServiceType(GetType(CommChannelImpl), ResourceStrings.LookupString(-1790315028), WellKnownObjectMode.Singleton)

    End Sub
End Module
