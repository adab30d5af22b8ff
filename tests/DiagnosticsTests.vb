''' <summary>
''' EV2400's debug capture and statistics, against the stand-in adapter in stubs/.
''' </summary>
Public Class DiagnosticsTests
    <Fact>
    Public Sub DebugCaptureWritesEachCallUntilTurnedOff()
        ' Its own adapter, so the capture file and the statistics belong to this test alone.
        Dim adapter As New EV2400()
        ' GetTempFileName creates the empty file that the capture writes into.
        Dim file As String = IO.Path.GetTempFileName()
        Dim version As Version = Nothing
        Dim read(0) As Byte
        Assert.True(adapter.debugCapture(True, file))
        Assert.Equal(UsbTransportStatus.Success, adapter.getVersion(version))
        ' The write length 1 is accepted and the read length 61 is refused, which is logged with
        ' the number.
        Assert.Equal(UsbTransportStatus.InvalidLength, adapter.i2cRead(&H10, 1, read, 61, read))
        ' Turning capture off should stop writing, so the getVersion after it must leave the file
        ' unchanged.
        Assert.True(adapter.debugCapture(False, file))
        Dim captured As String = IO.File.ReadAllText(file)
        Assert.Equal(UsbTransportStatus.Success, adapter.getVersion(version))
        Assert.Equal(captured, IO.File.ReadAllText(file))
        IO.File.Delete(file)
        ' The capture opens with the header line, then the entry line of the first call.
        Assert.StartsWith("IO Debug:" & Environment.NewLine & "Entering getVersion()" & Environment.NewLine, captured)
        Assert.Contains("Sent: 01-00-00-", captured)
        Assert.Contains("Received: 81-02-01-07-00-", captured)
        Assert.Contains("i2cRead: invalid read length: 61" & Environment.NewLine, captured)
    End Sub

    <Fact>
    Public Sub StatisticsCountCallsUntilCleared()
        Dim adapter As New EV2400()
        Dim stats As EV2400.StatsBlock
        Dim read(0) As Byte
        Assert.Equal(UsbTransportStatus.Success, adapter.register())
        ' The register is written, then read back through the pointer set to 0.
        Assert.Equal(UsbTransportStatus.Success, adapter.i2cWrite(&H13, 2, New Byte() {0, &H11}))
        Assert.Equal(UsbTransportStatus.Success, adapter.i2cRead(&H13, 1, New Byte() {0}, 1, read))
        Assert.Equal(UsbTransportStatus.InvalidAddress, adapter.i2cWrite(0, 1, read))
        Assert.Equal(UsbTransportStatus.GeneralFailure, adapter.i2cWrite(&H78, 1, read))
        adapter.getStatistics(stats)
        ' There are three i2cWrite calls, but only the successful one is counted; the two failures
        ' are counted only under their statuses.
        Assert.Equal(1, stats.numI2cWrite)
        Assert.Equal(1, stats.numI2cRead)
        Assert.Equal(1, stats.numInvalidAddress)
        Assert.Equal(1, stats.numGeneralFailure)
        ' Bad or reserved addresses are not driver errors, unlike the missing adapter in
        ' BoardTests.
        Assert.Equal(0, stats.numDriverError)
        adapter.clearStatistics()
        adapter.getStatistics(stats)
        ' After clearing, the block equals a default StatsBlock, with every count at zero.
        Assert.Equal(New EV2400.StatsBlock(), stats)
    End Sub
End Class
