''' <summary>
''' The bus transfers, made through IEV2400 against the stand-in adapter's targets in stubs/. Each
''' test uses its own I2C/SMBus address, as the targets keep their registers between tests.
''' </summary>
Public Class BusTests
    ''' <summary>
    ''' Every test gets a new EV2400, but the targets behind it keep their registers.
    ''' </summary>
    Private ReadOnly mAdapter As IEV2400 = New EV2400()

    <Fact>
    Public Sub I2cReadsBackWhatWasWritten()
        Dim read(2) As Byte
        Dim again(2) As Byte
        ' The first byte, &H20, is the register address and the other three are the data stored
        ' from there on.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.i2cWrite(&H10, 4, New Byte() {&H20, &HA1, &HB2, &HC3}))
        ' This overload writes the one register byte and then reads three.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.i2cRead(&H10, 1, New Byte() {&H20}, 3, read))
        Assert.Equal(New Byte() {&HA1, &HB2, &HC3}, read)
        ' The pointer is back at &H20 after the write of the register address alone.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.i2cWrite(&H10, 1, New Byte() {&H20}))
        ' With no register bytes given, the read starts wherever the target's pointer stands.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.i2cRead(&H10, 3, again))
        Assert.Equal(read, again)
    End Sub

    <Fact>
    Public Sub SmbusByteAndWordReadBack()
        Dim data As Byte
        Dim dataHi, dataLo As Byte
        Assert.Equal(UsbTransportStatus.Success, mAdapter.writeByte(&H11, &H5, &H5A))
        Assert.Equal(UsbTransportStatus.Success, mAdapter.readByte(&H11, &H5, data))
        Assert.Equal(Of Byte)(&H5A, data)
        ' sendByte only moves the pointer to register 5, so the next receiveByte reads &H5A from
        ' there.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.sendByte(&H11, &H5))
        Assert.Equal(UsbTransportStatus.Success, mAdapter.receiveByte(&H11, data))
        Assert.Equal(Of Byte)(&H5A, data)
        Assert.Equal(UsbTransportStatus.Success, mAdapter.writeWord(&H11, &H8, &H12, &H34))
        ' Reading one byte at &H8 after writeWord gives &H34, so the low byte sits at the command
        ' address.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.readByte(&H11, &H8, data))
        Assert.Equal(Of Byte)(&H34, data)
        Assert.Equal(UsbTransportStatus.Success, mAdapter.readWord(&H11, &H8, dataHi, dataLo))
        Assert.Equal(Of Byte)(&H12, dataHi)
        Assert.Equal(Of Byte)(&H34, dataLo)
    End Sub

    <Fact>
    Public Sub BlockReadsBackALongBlock()
        ' 130 bytes is more than the 60 that i2cWrite takes, and within the 240 that blockWrite
        ' allows.
        Dim written(129) As Byte
        Dim read() As Byte = Nothing
        Dim len As Integer
        For i = 0 To 129
            written(i) = CByte(i + 1)
        Next
        Assert.Equal(UsbTransportStatus.Success, mAdapter.blockWrite(&H12, &H40, 130, written))
        ' read starts as Nothing and comes back filled, with len giving the count; it may be
        ' longer, hence Take(130).
        Assert.Equal(UsbTransportStatus.Success, mAdapter.blockRead(&H12, &H40, len, read))
        Assert.Equal(130, len)
        Assert.Equal(written, read.Take(130).ToArray())
    End Sub

    <Fact>
    Public Sub GpioReadsBackTheLatch()
        ' Only pins 0, 2 and 3 are selected, so pin 1's High in levels is not written.
        Dim mask() As Boolean = {True, False, True, True, False, False, False, False}
        ' The plain zeros are converted to LogicLevel for the pins that the mask leaves out.
        Dim levels() As EV2400.LogicLevel = {EV2400.LogicLevel.High, EV2400.LogicLevel.High, EV2400.LogicLevel.Low, EV2400.LogicLevel.High, 0, 0, 0, 0}
        Dim read(7) As EV2400.LogicLevel
        Assert.Equal(UsbTransportStatus.Success, mAdapter.gpioWrite(mask, levels))
        Assert.Equal(UsbTransportStatus.Success, mAdapter.gpioRead(mask, read))
        Assert.Equal(EV2400.LogicLevel.High, read(0))
        Assert.Equal(EV2400.LogicLevel.Low, read(2))
        Assert.Equal(EV2400.LogicLevel.High, read(3))
    End Sub

    <Fact>
    Public Sub SpiReturnsTheBytesSent()
        Dim sent() As Byte = {&H9F, &H1, &H2}
        Dim read(2) As Byte
        ' The first argument is checked as an address: 1 passes here, while 5 is refused below.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.spiWriteRead(1, 3, sent, read))
        Assert.Equal(sent, read)
    End Sub

    <Fact>
    Public Sub DqReadsBackWhatWasWritten()
        Dim read(1) As Byte
        ' The bytes written with hdq8 should come back in the same order.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.dqWrite(EV2400.DqType.hdq8, 2, New Byte() {&H3C, &H7E}))
        Assert.Equal(UsbTransportStatus.Success, mAdapter.dqRead(EV2400.DqType.hdq8, 2, read))
        Assert.Equal(New Byte() {&H3C, &H7E}, read)
    End Sub

    <Fact>
    Public Sub UartReadsBackWhatWasWritten()
        Dim read(2) As Byte
        ' The three bytes go out, and uartRead with the same count should return them.
        Assert.Equal(UsbTransportStatus.Success, mAdapter.uartWrite(3, New Byte() {&H41, &H54, &HD}))
        Assert.Equal(UsbTransportStatus.Success, mAdapter.uartRead(3, read))
        Assert.Equal(New Byte() {&H41, &H54, &HD}, read)
    End Sub

    <Fact>
    Public Sub ReservedAddressNacks()
        Dim data As Byte
        Dim dataHi, dataLo As Byte
        ' 3 and the addresses below lie in I2C's reserved ranges. i2cWrite reports GeneralFailure
        ' for them, while the SMBus calls report InvalidResponse.
        Assert.Equal(UsbTransportStatus.GeneralFailure, mAdapter.i2cWrite(&H3, 1, New Byte() {0}))
        Assert.Equal(UsbTransportStatus.InvalidResponse, mAdapter.writeByte(&H78, 0, 1))
        Assert.Equal(UsbTransportStatus.InvalidResponse, mAdapter.readWord(&H7F, 0, dataHi, dataLo))
        Assert.Equal(UsbTransportStatus.InvalidResponse, mAdapter.receiveByte(&H1, data))
    End Sub

    <Fact>
    Public Sub AddressAndLengthAreChecked()
        Dim data(240) As Byte
        Dim len As Integer
        ' 128 does not fit in seven bits.
        Assert.Equal(UsbTransportStatus.InvalidAddress, mAdapter.i2cWrite(128, 1, data))
        ' 61 is one over the 60-byte limit for a plain I2C transfer.
        Assert.Equal(UsbTransportStatus.InvalidLength, mAdapter.i2cWrite(&H10, 61, data))
        ' A read of zero bytes is refused.
        Assert.Equal(UsbTransportStatus.InvalidLength, mAdapter.i2cRead(&H10, 0, data))
        ' Address 0 is refused before any transfer, unlike the reserved &H3, which reaches the
        ' bus.
        Assert.Equal(UsbTransportStatus.InvalidAddress, mAdapter.blockRead(0, 0, len, data))
        ' One over the 240-byte block limit.
        Assert.Equal(UsbTransportStatus.InvalidLength, mAdapter.blockWrite(&H12, 0, 241, data))
        ' The length 3 exceeds the 2-byte array, so it is caught as a length error.
        Assert.Equal(UsbTransportStatus.InvalidLength, mAdapter.blockWrite(&H12, 0, 3, New Byte(1) {}))
        ' The mask has seven pins and the levels have eight; both must be eight.
        Assert.Equal(UsbTransportStatus.InvalidLength, mAdapter.gpioWrite(New Boolean(6) {}, New EV2400.LogicLevel(7) {}))
        Assert.Equal(UsbTransportStatus.InvalidAddress, mAdapter.spiWriteRead(5, 1, data, data))
        ' UART writes share the 60-byte limit.
        Assert.Equal(UsbTransportStatus.InvalidLength, mAdapter.uartWrite(61, data))
    End Sub

    <Fact>
    Public Sub DqTypeOutsideTheEnumIsInvalid()
        ' 3 is cast into the enum but names no member, so it gives the Invalid status.
        Assert.Equal(UsbTransportStatus.Invalid, mAdapter.dqWrite(CType(3, EV2400.DqType), 1, New Byte() {0}))
    End Sub

    <Fact>
    Public Sub UartReadOfAnEmptyQueueFails()
        Dim read(0) As Byte
        ' Asks for one byte and expects GeneralFailure.
        Assert.Equal(UsbTransportStatus.GeneralFailure, mAdapter.uartRead(1, read))
    End Sub
End Class
