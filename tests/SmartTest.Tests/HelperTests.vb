Imports System.Runtime.InteropServices

' These tests share Trace.Listeners and BinaryHelpers' one structure buffer, so they stay in one class.
Public Class HelperTests

    ''' <summary>
    ''' Sequential layout puts First at byte 0 and Second at byte 4, matching the bytes the tests
    ''' write.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private NotInheritable Class TwoNumbers
        Public First As Integer
        Public Second As Integer
    End Class

    ''' <summary>
    ''' Fail throws, so any assertion raised through Trace during a test surfaces as an exception
    ''' instead of passing silently.
    ''' </summary>
    Private NotInheritable Class FailingListener
        Inherits TraceListener
        Public Overrides Sub Fail(ByVal message As String, ByVal detailMessage As String)
            Throw New InvalidOperationException(message)
        End Sub
        Public Overrides Sub Write(ByVal message As String)
        End Sub
        Public Overrides Sub WriteLine(ByVal message As String)
        End Sub
    End Class

    <Fact>
    Public Sub InstallKeepsWhatASetterSetWhenNothingIsConfigured()
        ' The listeners are copied so the Finally block can restore the collection, whatever
        ' Install adds or removes.
        Dim listeners(Trace.Listeners.Count - 1) As TraceListener
        Trace.Listeners.CopyTo(listeners, 0)
        CrashReporter.SetCustomerName("name")
        CrashReporter.SetCustomerEmail("name@example.com")
        CrashReporter.SetRequireConsent(True)
        Try
            CrashReporter.Install()
            ' The consent flag set before Install must survive it when nothing else is configured.
            Assert.True(CrashReporter.GetRequireConsent())
        Finally
            Trace.Listeners.Clear()
            Trace.Listeners.AddRange(listeners)
        End Try
    End Sub

    <Fact>
    Public Sub SectorBufferFillsAStructureSmallerThanItself()
        Dim listener As New FailingListener
        Trace.Listeners.Add(listener)
        Try
            Dim buffer As New Buffers.DataBuffer
            ' In little-endian order, byte 0 becomes First = 7 and byte 4 becomes Second = 9. The
            ' rest of the larger buffer is ignored.
            buffer.Bytes(0) = 7
            buffer.Bytes(4) = 9
            Dim numbers As New TwoNumbers
            buffer.CopyFromStructure(numbers)
            Assert.Equal(9, numbers.Second)
        Finally
            Trace.Listeners.Remove(listener)
        End Try
    End Sub

    <Fact>
    Public Sub StreamFillsAStructureAndTellsOfAShortRead()
        Dim numbers As New TwoNumbers
        ' Eight bytes fill both fields, giving First 1 and Second 2, and the call returns True.
        Assert.True(BinaryHelpers.ReadStructureFromStream(New IO.MemoryStream(New Byte() {1, 0, 0, 0, 2, 0, 0, 0}), numbers))
        Assert.Equal(2, numbers.Second)
        ' Only four bytes are available, so the read is short and returns False.
        Assert.False(BinaryHelpers.ReadStructureFromStream(New IO.MemoryStream(New Byte() {3, 0, 0, 0}), numbers))
    End Sub

    <Fact>
    Public Sub SetKeyAtReplacesTheKeyInSortedOrder()
        Dim keys As New AppHelpers.GrowableSortedList(Of Integer)
        Dim elements As New Utilities.SortedKeyList(Of Integer)
        For Each key As Integer In New Integer() {1, 2, 3}
            keys.AddKey(key)
            elements.AddKey(key)
        Next
        ' Replacing the key at index 0 turns 1,2,3 into 2,3,5. The new key moves to its sorted
        ' place at index 2, and 1 is gone.
        keys.SetKeyAt(0, 5)
        elements.SetKeyAt(0, 5)
        Assert.False(keys.HasKey(1))
        Assert.Equal(5, keys.GetKeyAt(2))
        Assert.False(elements.ContainsKey(1))
        Assert.Equal(5, elements.GetKeyAt(2))
    End Sub

    <Fact>
    Public Sub LongPathPrefixIsFoundInAnyCase()
        ' A lower-case long-path prefix still matches, while an ordinary drive path does not.
        Assert.True(AppHelpers.HasKnownPrefix("\\?\unicodeunc\server\share"))
        Assert.False(AppHelpers.HasKnownPrefix("C:\Temp"))
    End Sub

End Class
