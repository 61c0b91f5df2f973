''' <summary>
''' Builds one disk the way the monitoring side fills it, publishes it as list text and reads it
''' back as the window does. Model and serial come from HexToText. The display name ends in the
''' capacity from FormatGigabytes, and one attribute has a raw value wider than 32 bits. The last
''' test covers how HexToText handles short input and pairs that are not text.
''' </summary>
Public Class ServiceTests

    <Fact>
    Public Sub MonitoringCyclePublishesWhatTheWindowReadsBack()
        ' Filled as Launcher.ReadDiskDescription and SmartNative.ReadSmartAttributes fill it.
        Dim d As New DiskIpcModule.DiskDescription
        d.Model = HexStringDecoder.HexToText("4153534D4E552047", True)
        d.Serial = HexStringDecoder.HexToText("31323334", False)
        d.Revision = "FW01"
        d.DisplayName = "Disk Number Windows 0; Connected via SATA,Capacity in GB :" + BinaryHelpers.FormatGigabytes(1610612736L)
        Dim attributes As New SortedList(Of Byte, Smart.SmartAttribute)
        Dim attribute As New Smart.SmartAttribute
        ' 1 × 4294967296 + 5 gives 4294967301, so the high 32 bits must survive publishing.
        attribute.RawValue = CULng(5UI + 1US * 4294967296.0)
        attribute.Threshold = 0
        attribute.CurrentValue = 100
        attribute.WorstValue = 98
        attribute.IsPreFailure = True
        attributes(9) = attribute
        attributes(9).Threshold = 20
        d.Attributes = attributes
        Dim t As New DiskIpcModule.DiskDescriptionList
        t.Disks.Add(d)
        t.Timestamp = Now

        Dim read As DiskIpcModule.DiskDescription = New DiskIpcModule.DiskDescriptionList(t.ToString).Disks(0)

        Assert.Equal("SAMSUNG", read.Model)
        Assert.Equal("1234", read.Serial)
        Assert.EndsWith(":1.5", read.DisplayName)
        Assert.Equal(4294967301UL, read.Attributes(9).RawValue)
        Assert.Equal(20, read.Attributes(9).Threshold)
        Assert.Equal(98, read.Attributes(9).WorstValue)
    End Sub

    <Fact>
    Public Sub HexToTextStopsAtTheFirstPairThatIsNotText()
        ' Two hex pairs give two characters, "AB".
        Assert.Equal("AB", HexStringDecoder.HexToText("4241", True))
        ' A single digit makes no full pair, so the result is empty.
        Assert.Equal(String.Empty, HexStringDecoder.HexToText("4", False))
        ' A pair below 32 or not hex gives the rest of the string after that pair, trimmed.
        Assert.Equal("4243", HexStringDecoder.HexToText("411F4243", False))
        Assert.Equal("4243", HexStringDecoder.HexToText("41ZZ4243", False))
    End Sub

End Class
