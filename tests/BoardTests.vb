''' <summary>
''' The board-level calls, made through IEV2400 against the stand-in adapter in stubs/.
''' </summary>
Public Class BoardTests
    ''' <summary>
    ''' xUnit builds a new BoardTests for each test, so each test gets a fresh EV2400, reached only
    ''' through the interface.
    ''' </summary>
    Private ReadOnly mAdapter As IEV2400 = New EV2400()

    <Fact>
    Public Sub FindsTheAdapter()
        Dim version As Version = Nothing
        Assert.True(mAdapter.targetAttached())
        ' Expects the adapter to report version 2.1.7.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.getVersion(version))
        Assert.Equal(New Version(2, 1, 7), version)
    End Sub

    <Fact>
    Public Sub UnpluggedAdapterIsNotFoundUntilResetAndRegister()
        Dim adapter As EV2400
        Dim version As Version = Nothing
        Dim stats As EV2400.StatsBlock
        ' The constructor reads this variable, so it is cleared in Finally right after
        ' construction, and tests that follow see the adapter again.
        Environment.SetEnvironmentVariable("EV2400_STUB_UNPLUGGED", "1")
        Try
            adapter = New EV2400()
        Finally
            Environment.SetEnvironmentVariable("EV2400_STUB_UNPLUGGED", Nothing)
        End Try
        Assert.False(adapter.targetAttached())
        Assert.Equal(UsbTransportStatus.DeviceNotFound, adapter.getVersion(version))
        Assert.Equal(UsbTransportStatus.DeviceNotFound, adapter.register())
        ' getVersion and register each count the missing adapter as a driver error.
        adapter.getStatistics(stats)
        ' Two failed calls give a count of exactly two.
        Assert.Equal(2, stats.numDriverError)
        ' Once the variable is gone, reset lets register look for the adapter again and find it.
        adapter.reset()
        Assert.Equal(UsbTransportStatus.Success, adapter.register())
        Assert.Equal(UsbTransportStatus.Success, adapter.getVersion(version))
    End Sub

    <Fact>
    Public Sub GetCapabilitiesReadsIdAndCommandMask()
        Dim id As EV2400.Id
        Dim commandMask() As Byte = Nothing
        Assert.Equal(UsbTransportStatus.Success, mAdapter.getCapabilities(id, commandMask))
        ' The adapter is expected to identify itself as the high-speed board.
        Assert.Equal(EV2400.Id.EvHighSpeed, id)
        ' The board-level opcodes 0..7 and the bus opcodes 32..48 are answered.
        Assert.Equal(New Byte() {&HFF, 0, 0, 0, &HFF, &HFF, 1, 0}, commandMask.Take(8).ToArray())
    End Sub

    <Fact>
    Public Sub SetBusSpeedIsKept()
        ' The speed set here should be what getBusSpeed reports back.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.setBusSpeed(EV2400.BusSpeed.Speed400KHz))
        Assert.Equal(EV2400.BusSpeed.Speed400KHz, mAdapter.getBusSpeed())
    End Sub

    <Fact>
    Public Sub SetPullUpsSucceeds()
        Assert.Equal(UsbTransportStatus.Success, mAdapter.setPullUps(EV2400.ResistorValue.Ohm10k, EV2400.ResistorValue.OpenDrain))
    End Sub

    <Fact>
    Public Sub EepromReadsBackWhatWasWritten()
        Dim written() As Byte = {&H12, &H34, &H56, &H78}
        Dim read(3) As Byte
        Assert.Equal(UsbTransportStatus.Success, mAdapter.eepromWrite(100, 4, written))
        Assert.Equal(UsbTransportStatus.Success, mAdapter.eepromRead(100, 4, read))
        Assert.Equal(written, read)
    End Sub

    <Fact>
    Public Sub EepromChecksAddressAndLength()
        Dim data(60) As Byte
        ' Address 8192 is rejected outright, so addresses run from 0 to 8191.
        Assert.Equal(UsbTransportStatus.InvalidAddress, mAdapter.eepromWrite(8192, 1, data))
        ' data has 61 bytes, yet a length of 61 is refused, so the limit is on the length itself
        ' and not on the buffer.
        Assert.Equal(UsbTransportStatus.InvalidLength, mAdapter.eepromRead(0, 61, data))
        ' 8190 is a valid start, but 8190 + 3 runs past 8191, so the fault is the length and not
        ' the address.
        Assert.Equal(UsbTransportStatus.InvalidLength, mAdapter.eepromWrite(8190, 3, data))
        ' The last two bytes are still in range.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.eepromWrite(8190, 2, data))
    End Sub

    <Fact>
    Public Sub SetPecEnabledIsKept()
        Assert.Equal(UsbTransportStatus.Success, mAdapter.setPecEnabled(True))
        Assert.True(mAdapter.getPecEnabled())
        Assert.Equal(UsbTransportStatus.Success, mAdapter.setPecEnabled(False))
        Assert.False(mAdapter.getPecEnabled())
    End Sub

    <Fact>
    Public Sub BoardTestPasses()
        Assert.Equal(UsbTransportStatus.Success, mAdapter.boardTest())
    End Sub

    <Fact>
    Public Sub CodeToStringNamesEachStatus()
        Dim text As String = Nothing
        ' codeToString is reached by casting back to EV2400.
        DirectCast(mAdapter, EV2400).codeToString(UsbTransportStatus.DeviceNotFound, text)
        Assert.Equal("Device Not Found", text)
        DirectCast(mAdapter, EV2400).codeToString(UsbTransportStatus.Invalid, text)
        ' A status with no name of its own falls back to this text.
        Assert.Equal("Unknown Code", text)
    End Sub
End Class
