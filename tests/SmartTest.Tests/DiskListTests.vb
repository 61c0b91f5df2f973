''' <summary>
''' Tests the text round trip of disk lists: a DiskDescriptionList or DiskDescription is turned into
''' text with ToString and rebuilt with the constructor that takes that text. The tests check that
''' names, serials, attribute keys, raw values, thresholds, predictions and charts come back
''' unchanged. They also check that text with too few fields throws. The last two tests check when
''' Smart.GetAttributeValue returns the raw value instead of the current value, and how it sets
''' isRaw. NewAttribute builds every attribute used here.
''' </summary>
Public Class DiskListTests

    Private Shared Function NewAttribute(ByVal current As Integer, ByVal raw As ULong, ByVal threshold As Integer) As Smart.SmartAttribute
        Dim a As New Smart.SmartAttribute
        a.CurrentValue = current
        ' Worst is one below current, so the two fields never hold the same number and a swapped
        ' field would show.
        a.WorstValue = current - 1
        a.RawValue = raw
        a.Threshold = threshold
        ' The pre-failure text comes from the hidden strings; with their stand-in only True reads back as written.
        a.IsPreFailure = True
        Return a
    End Function

    <Fact>
    Public Sub PublishedListIsReadBackIntoTheSameDisksAndAttributes()
        Dim published As New DiskIpcModule.DiskDescriptionList
        published.Timestamp = New DateTime(2026, 12, 15, 10, 30, 0)
        For Each name As String In New String() {"Disk 0", "Disk 1"}
            Dim d As New DiskIpcModule.DiskDescription
            d.DisplayName = name
            d.Model = "Model " & name
            d.Revision = "1.0"
            d.Serial = "SN " & name
            ' 12345678901 is larger than 4294967295, so the round trip must keep the bits above
            ' the low 32.
            d.Attributes.Add(5, NewAttribute(100, 12345678901UL, 36))
            ' The low byte of &H1F002D is &H2D, which is 45. The temperature test expects exactly
            ' that value.
            d.Attributes.Add(194, NewAttribute(40, &H1F002DUL, 0))
            published.Disks.Add(d)
        Next

        ' The list is rebuilt from the text of the published one, so every field below has passed
        ' through serialisation and parsing.
        Dim read As New DiskIpcModule.DiskDescriptionList(published.ToString)

        Assert.Equal(published.Timestamp, read.Timestamp)
        Assert.Equal(2, read.Disks.Count)
        For i As Integer = 0 To 1
            Assert.Equal(published.Disks(i).DisplayName, read.Disks(i).DisplayName)
            Assert.Equal(published.Disks(i).Serial, read.Disks(i).Serial)
            ' Keys come back as bytes in sorted order: 5, then 194.
            Assert.Equal(New Byte() {5, 194}, read.Disks(i).Attributes.Keys)
            Assert.Equal(12345678901UL, read.Disks(i).Attributes(5).RawValue)
            Assert.Equal(36, read.Disks(i).Attributes(5).Threshold)
            ' Serialising the read-back disk again must give the same text, so nothing is lost or
            ' reordered.
            Assert.Equal(published.Disks(i).ToString, read.Disks(i).ToString)
        Next
    End Sub

    <Fact>
    Public Sub EmptyListReadsBackWithNoDisks()
        Dim published As New DiskIpcModule.DiskDescriptionList
        ' A list with no disks must parse back to an empty Disks collection rather than throw.
        Dim read As New DiskIpcModule.DiskDescriptionList(published.ToString)
        Assert.Empty(read.Disks)
    End Sub

    <Fact>
    Public Sub PredictionsAndChartsReadBackAndNothingReadsAsEmpty()
        Dim d As New DiskIpcModule.DiskDescription
        d.Prediction.Add(9, TimeSpan.FromDays(30))
        d.ChartsA.Add(1, New Connection.ChartA("a"))
        d.ChartsB.Add(2, New Connection.ChartB("b"))
        d.Attributes = Nothing

        Dim read As New DiskIpcModule.DiskDescription(d.ToString)

        Assert.Empty(read.Attributes)
        Assert.Equal(TimeSpan.FromDays(30), read.Prediction(9))
        Assert.Equal("a", read.ChartsA(1).ToString)
        Assert.Equal("b", read.ChartsB(2).ToString)
    End Sub

    <Fact>
    Public Sub ShortOrMalformedTextThrows()
        ' Only two fields separated by RS is too short for a disk description, so the parse
        ' throws.
        Assert.ThrowsAny(Of Exception)(Function() New DiskIpcModule.DiskDescription("name" & DiskIpcModule.RS & "model"))
        Assert.ThrowsAny(Of Exception)(Function() New Smart.SmartAttribute("100"))
    End Sub

    <Fact>
    Public Sub TemperatureWithZeroThresholdIsShownRaw()
        Dim isRaw As Boolean
        ' Attribute 194 with threshold 0 yields the raw low byte, &H2D = 45, and sets isRaw.
        Assert.Equal(CByte(45), Smart.GetAttributeValue(194, NewAttribute(40, &H1F002DUL, 0), isRaw))
        Assert.True(isRaw)
    End Sub

    <Fact>
    Public Sub CurrentValueIsShownUnlessTemperatureHasZeroThreshold()
        ' isRaw starts True so the asserts show that the call clears it.
        Dim isRaw As Boolean = True
        Assert.Equal(CByte(40), Smart.GetAttributeValue(190, NewAttribute(40, &H1F002DUL, 10), isRaw))
        Assert.False(isRaw)
        isRaw = True
        ' Attribute 5 with threshold 0 still gives its current value, 100, because the raw rule
        ' did not apply to it.
        Assert.Equal(CByte(100), Smart.GetAttributeValue(5, NewAttribute(100, &H1F002DUL, 0), isRaw))
        Assert.False(isRaw)
    End Sub

End Class
