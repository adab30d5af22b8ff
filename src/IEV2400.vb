''' <summary>
''' Defines the result codes for adapter operations and the interface an adapter implementation must
''' provide: configuration, EEPROM access, I2C and SMBus-style transfers, GPIO, SPI, DQ and UART
''' transfers, plus attachment and debug-capture checks. Most members return a UsbTransportStatus
''' and pass their results back through ByRef parameters. Only getBusSpeed, getPecEnabled,
''' targetAttached and debugCapture return their value directly.
''' </summary>
Public Enum UsbTransportStatus
    Success
    GeneralFailure
    InvalidAddress
    InvalidLength
    InvalidResponse
    DriverError
    DeviceNotFound
    UnsupportedFeature
    SimulatedError
    BadWriteInput
    EmptyWriteInput
    BadEncoding
    Invalid
    WriteReadBackNACKed
    WriteReadBackMismatch
End Enum

''' <summary>
''' Callers should check each returned status before using the ByRef outputs, because a failure code
''' is the only error signal these signatures carry.
''' </summary>
Public Interface IEV2400
    Function getCapabilities(ByRef id As EV2400.Id, ByRef commandMask() As Byte) As UsbTransportStatus
    Function getVersion(ByRef version As Version) As UsbTransportStatus
    Function setBusSpeed(speed As EV2400.BusSpeed) As UsbTransportStatus
    ''' <summary>
    ''' This getter returns the speed itself, so it has no status to report a failed query.
    ''' </summary>
    Function getBusSpeed() As EV2400.BusSpeed
    ''' <summary>
    ''' Callers that pass only two resistor values still get EV2400.ResistorValue.Ohm10k for gpio3.
    ''' </summary>
    Function setPullUps(gpio1 As EV2400.ResistorValue, gpio2 As EV2400.ResistorValue, Optional gpio3 As EV2400.ResistorValue = EV2400.ResistorValue.Ohm10k) As UsbTransportStatus
    Function eepromWrite(address As Integer, numBytes As Integer, data() As Byte) As UsbTransportStatus
    Function eepromRead(address As Integer, numBytes As Integer, ByRef data As Byte()) As UsbTransportStatus
    Function setPecEnabled(enabled As Boolean) As UsbTransportStatus
    Function getPecEnabled() As Boolean
    Function boardTest() As UsbTransportStatus
    Function i2cWrite(address As Integer, dataLen As Integer, data() As Byte) As UsbTransportStatus
    Function i2cRead(deviceAddress As Integer, numBytesToRead As Integer, ByRef dataRead() As Byte) As UsbTransportStatus
    ''' <summary>
    ''' This overload adds a write buffer and its length to the plain read above it.
    ''' </summary>
    Function i2cRead(deviceAddress As Integer, numBytesToWrite As Integer, dataWrite() As Byte, numBytesToRead As Integer, ByRef dataRead() As Byte) As UsbTransportStatus
    Function sendByte(devAddr As Byte, data As Byte) As UsbTransportStatus
    Function writeByte(devAddr As Byte, command As Byte, data As Byte) As UsbTransportStatus
    ''' <summary>
    ''' A 16-bit value is passed as two bytes, so &amp;H1234 is sent as dataHi &amp;H12 and dataLo
    ''' &amp;H34.
    ''' </summary>
    Function writeWord(devAddr As Byte, command As Byte, dataHi As Byte, dataLo As Byte) As UsbTransportStatus
    Function blockWrite(devAddr As Byte, command As Byte, len As Integer, ByRef data As Byte()) As UsbTransportStatus
    Function receiveByte(devAddr As Byte, ByRef data As Byte) As UsbTransportStatus
    Function readByte(devAddr As Byte, command As Byte, ByRef data As Byte) As UsbTransportStatus
    Function readWord(devAddr As Byte, command As Byte, ByRef dataHi As Byte, ByRef dataLo As Byte) As UsbTransportStatus
    ''' <summary>
    ''' Because len is ByRef, an implementation can return the received byte count in it alongside
    ''' the data.
    ''' </summary>
    Function blockRead(devAddr As Byte, command As Byte, ByRef len As Integer, ByRef data As Byte()) As UsbTransportStatus
    Function gpioWrite(writeMask As Boolean(), writeLevel As EV2400.LogicLevel()) As UsbTransportStatus
    Function gpioRead(readMask As Boolean(), ByRef readLevel As EV2400.LogicLevel()) As UsbTransportStatus
    Function spiWriteRead(slaveSelect As Integer, numBytes As Integer, writeData As Byte(), ByRef readData As Byte()) As UsbTransportStatus
    Function dqWrite(type As EV2400.DqType, numBytes As Integer, data As Byte()) As UsbTransportStatus
    Function dqRead(type As EV2400.DqType, numBytes As Integer, ByRef data As Byte()) As UsbTransportStatus
    Function uartWrite(numBytes As Integer, data As Byte()) As UsbTransportStatus
    Function uartRead(numBytes As Integer, ByRef data As Byte()) As UsbTransportStatus
    Function targetAttached() As Boolean
    Function debugCapture(enabled As Boolean, filename As String) As Boolean
End Interface
