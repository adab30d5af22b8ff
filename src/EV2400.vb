' Drives a USB HID adapter that connects a PC to I2C, SMBus, GPIO, SPI, DQ and UART targets, and
' to the adapter's own EEPROM, bus settings and self-test. The transfer methods lock the shared
' mutex and check the cached attach flag and their arguments. They then fill a fresh zeroed
' command buffer whose first byte is a UsbCommand request code and exchange it through
' sendAndReceive, which refills rxBuffer. A reply is trusted only after its response code and
' status byte are checked, and its payload then starts at rxBuffer index 2 or 3 depending on the
' command. Each return from a locked method releases the mutex, mostly through Release, and
' outcomes are tallied in mStats. Optional debug capture logs entry messages and hex dumps of
' every buffer to a text file.
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' With ClassInterfaceType.None, COM clients reach this class only through the IEV2400 interface,
''' so public members without an Implements clause, such as register, clearStatistics and
''' codeToString, are visible only to .NET callers.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>Public Class EV2400
    Implements IEV2400
#Region "Variables"
    Private mUsbHid As UsbHid        'The USB communication object
    ''' <summary>
    ''' Set only by a successful setPecEnabled call and read back by getPecEnabled; it starts False
    ''' and is never read from the adapter.
    ''' </summary>
    Private mPecEnabled As Boolean   'Tracks the state of PEC on the board
    ''' <summary>
    ''' Sampled in the constructor and in register only; every transfer method returns
    ''' DeviceNotFound while it is False, even if the adapter has since been plugged in.
    ''' </summary>
    Private mDeviceAttached As Boolean 'Tracks if the device is attached or not
    ''' <summary>
    ''' Every transfer writes the command buffer and then reads the shared rxBuffer, so two threads
    ''' must never overlap between Lock and Release. A Mutex is re-entrant for the thread that owns
    ''' it.
    ''' </summary>
    Private mMutex As New Mutex 'Used to lock overal access to the class because the USB & SMB protocols can't be interlaced
    ''' <summary>
    ''' Reset to zero at the start of each sendAndReceive call.
    ''' </summary>
    Private mRetries As Integer = 0 ''Used to track the number of driver retries
    Private mDebugCapture As Boolean = False 'Tracks if some debug capture is being performed
    ''' <summary>
    ''' Only valid while mDebugCapture is True. debugCapture opens and closes it.
    ''' </summary>
    Private mDebugFile As System.IO.StreamWriter 'The file stream used for any debug capture
    ''' <summary>
    ''' Starts at Speed100KHz in the constructor and changes only after the adapter acknowledges
    ''' setBusSpeed.
    ''' </summary>
    Private mBusSpeed As BusSpeed 'The current bus speed of the adapter
    ''' <summary>
    ''' Counters that the transfer methods update. Read them through getStatistics and zero them
    ''' with clearStatistics.
    ''' </summary>
    Private mStats As StatsBlock
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The attach state is read once here. If the adapter is plugged in after construction, call
    ''' register before any transfer, or every call returns DeviceNotFound.
    ''' </summary>
    Public Sub New()
        mUsbHid = New UsbHid()
        mDeviceAttached = mUsbHid.deviceIsAttached()
        mBusSpeed = BusSpeed.Speed100KHz
        ' Starts every counter at zero so that getStatistics reports only activity of this
        ' instance.
        clearStatistics()
    End Sub
#End Region

#Region "Driver Functions"
    ''' <summary>
    ''' Re-reads the attach state from the USB object and caches it in mDeviceAttached, which every
    ''' transfer method checks first. A missing adapter counts as a driver error.
    ''' </summary>
    Public Function register() As UsbTransportStatus
        Lock("register")
        If mUsbHid.deviceIsAttached Then
            mDeviceAttached = True
            Return Release(UsbTransportStatus.Success)
        Else
            mDeviceAttached = False
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If
    End Function
    ''' <summary>
    ''' Takes and releases the mutex but changes no state, and always reports UnsupportedFeature.
    ''' </summary>
    Public Function unregister() As UsbTransportStatus
        Lock("unregister")
        Return Release(UsbTransportStatus.UnsupportedFeature)
    End Function
    ''' <summary>
    ''' Replaces the USB object without re-reading the attach flag, so call register afterwards to
    ''' bring mDeviceAttached in line with the new object.
    ''' </summary>
    Public Sub reset()
        mUsbHid = New UsbHid()
    End Sub
#End Region

#Region "Board Level Functions"


    ''' <summary>
    ''' Returns the board Id from rxBuffer(1) and sixteen command-mask bytes from rxBuffer(2) to
    ''' rxBuffer(17). The response status byte is not examined here. Each early return frees the
    ''' mutex by calling ReleaseMutex directly, so any new exit path must do the same.
    ''' </summary>
    Public Function getCapabilities(ByRef id As Id, ByRef commandMask() As Byte) As UsbTransportStatus Implements IEV2400.getCapabilities
        Dim outBuf() As Byte 'The output buffer
        Dim iter As Integer

        Lock("getCapabilities")

        debug("Entering getCapabilities()")

        ' The mutex is already held here, so this early return must release it before leaving.
        If Not mDeviceAttached Then
            debug("getCapabilities: adapter not attached")
            mStats.numDriverError += 1
            mMutex.ReleaseMutex()
            Return UsbTransportStatus.DeviceNotFound
        End If

        ' ReDim with upper bound 64 gives 65 zeroed bytes, indexes 0 to 64. Only byte 0 is set, so
        ' the rest of the request goes out as zeros.
        ReDim outBuf(64)

        'Build and send board capabilities command
        outBuf(0) = UsbCommand.getCapabliities
        If Not sendAndReceive(outBuf) Then
            debug("getCapabilities: driver error")
            mStats.numDriverError += 1
            mMutex.ReleaseMutex()
            Return UsbTransportStatus.DriverError
        End If

        ' Response codes are the request code plus 128, so getCapabilities (0) expects 128 here.
        If rxBuffer(0) <> UsbCommand.getCapabilitiesResponse Then
            debug("version: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            mMutex.ReleaseMutex()
            Return UsbTransportStatus.InvalidResponse
        End If

        ' The raw byte is converted to the Id enum by position: 0 is EvMini, 1 is EvHighSpeed and
        ' 2 is EvEvalPlatform.
        id = rxBuffer(1)

        ' Upper bound 16 gives the caller 17 elements. The loop fills indexes 0 to 15, and index
        ' 16 stays zero.
        ReDim commandMask(16)

        For iter = 0 To 15
            commandMask(iter) = rxBuffer(iter + 2)
        Next
        mMutex.ReleaseMutex()

        Return UsbTransportStatus.Success
    End Function

    ''' <summary>
    ''' Builds the version from three reply bytes taken as major, minor and build. For example,
    ''' rxBuffer(1..3) = 2, 0, 5 yields 2.0.5. Like getCapabilities, it releases the mutex directly
    ''' on each path.
    ''' </summary>
    Public Function getVersion(ByRef version As Version) As UsbTransportStatus Implements IEV2400.getVersion
        Dim outBuf() As Byte

        Lock("getVersion")

        debug("Entering getVersion()")

        If Not mDeviceAttached Then
            debug("getVersion: adapter not attached")
            mStats.numDriverError += 1
            mMutex.ReleaseMutex()
            Return UsbTransportStatus.DeviceNotFound
        End If

        ReDim outBuf(64)

        'Build and send version command. Expecting a getVersionResponse from the adapter
        outBuf(0) = UsbCommand.getVersion
        If Not sendAndReceive(outBuf) Then
            debug("getVersion: driver error")
            mStats.numDriverError += 1
            mMutex.ReleaseMutex()
            Return UsbTransportStatus.DriverError
        End If

        If rxBuffer(0) <> UsbCommand.getVersionResponse Then
            debug("getVersion: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            mMutex.ReleaseMutex()
            Return UsbTransportStatus.InvalidResponse
        End If

        ' The Version(major, minor, build) constructor is used, so the revision part is left
        ' undefined.
        version = New Version(rxBuffer(1), rxBuffer(2), rxBuffer(3))
        mMutex.ReleaseMutex()

        Return UsbTransportStatus.Success
    End Function

    ''' <summary>
    ''' Any value other than Speed100KHz is encoded as Speed400KHz (byte 1). The cached speed is
    ''' updated only after the adapter replies with setBusSpeedResponse, so a failed call leaves
    ''' getBusSpeed reporting the previous speed.
    ''' </summary>
    Public Function setBusSpeed(ByVal speed As BusSpeed) As UsbTransportStatus Implements IEV2400.setBusSpeed
        Dim outBuf() As Byte

        debug("Entering setBusSpeed()")
        Lock("setBusSpeed")

        If Not mDeviceAttached Then
            debug("setBusSpeed: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.setBusSpeed
        ' Maps the request onto the two encodings the adapter takes: Speed100KHz is sent as 0, and
        ' everything else is sent as 1.
        If speed = BusSpeed.Speed100KHz Then
            outBuf(1) = BusSpeed.Speed100KHz
        Else
            outBuf(1) = BusSpeed.Speed400KHz
        End If

        If Not sendAndReceive(outBuf) Then
            debug("setBusSpeed: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.setBusSpeedResponse Then
            debug("setBusSpeed: invalid opcode in response from driver")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        ' Stores the argument as passed, after the adapter has accepted the command.
        mBusSpeed = speed
        Return Release(UsbTransportStatus.Success)
    End Function

    ''' <summary>
    ''' Returns the cached value without locking or asking the adapter. It reflects the constructor
    ''' default or the last acknowledged setBusSpeed.
    ''' </summary>
    Public Function getBusSpeed() As BusSpeed Implements IEV2400.getBusSpeed
        Return mBusSpeed
    End Function

    ''' <summary>
    ''' Sends one ResistorValue byte for each of three GPIO lines, where OpenDrain is 0 and Ohm10k
    ''' is 1. gpio3 defaults to Ohm10k when omitted. A nonzero status byte in rxBuffer(1) becomes
    ''' GeneralFailure. Its log lines carry the prefix setReset.
    ''' </summary>
    Public Function setPullUps(ByVal gpio1 As ResistorValue, ByVal gpio2 As ResistorValue, Optional ByVal gpio3 As ResistorValue = ResistorValue.Ohm10k) As UsbTransportStatus Implements IEV2400.setPullUps
        Dim outBuf() As Byte

        debug("Entering setPullUps()")
        Lock("setPullUps")

        If Not mDeviceAttached Then
            debug("setReset: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.setPullUpResistors
        outBuf(1) = gpio1
        outBuf(2) = gpio2
        outBuf(3) = gpio3

        If Not sendAndReceive(outBuf) Then
            debug("setReset: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.setPullUpResistorsResponse Then
            debug("setReset: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        ' rxBuffer(1) is the adapter's status for the request, and zero means it was carried out.
        If rxBuffer(1) = 0 Then
            Return Release(UsbTransportStatus.Success)
        Else
            debug("setReset: error received from target device")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If
    End Function

    ''' <summary>
    ''' Writes 1 to 60 bytes into the adapter EEPROM, whose addresses this code treats as 0 to 8191.
    ''' The range must not run past 8191, and data must hold at least numBytes bytes, because
    ''' nothing checks its length.
    ''' </summary>
    Public Function eepromWrite(ByVal address As Integer, ByVal numBytes As Integer, ByVal data() As Byte) As UsbTransportStatus Implements IEV2400.eepromWrite
        Dim outBuf() As Byte
        Dim iter As Integer

        debug("Entering writeEeprom()")
        Lock("writeEeprom")


        If Not mDeviceAttached Then
            debug("writeEeprom: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        ' Rejects addresses outside 0 to 8191 before any length check, so a bad address is counted
        ' as InvalidAddress even when the length is also bad.
        If address < 0 Or address >= (8 * 1024) Then
            debug("writeEeprom: invalid address: " & address)
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        ' 60 is the most payload that fits after the 4-byte header in this 64-byte exchange.
        If numBytes < 1 Or numBytes > 60 Then
            debug("writeEeprom: invalid numBytes " & numBytes)
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ' Keeps the write inside the 8192-byte space. At address 8190, numBytes 3 fails because 3
        ' > 2. At address 8132, 60 bytes pass because 60 > 60 is false, and the write ends exactly
        ' at 8191.
        If numBytes > (8 * 1024) - address Then
            debug("writeEeprom: invalid length")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.eepromWrite
        ' The address goes out high byte first. For example, 4660 (0x1234) gives outBuf(1) = 0x12
        ' and outBuf(2) = 0x34.
        outBuf(1) = (address >> 8) And &HFF
        outBuf(2) = (address) And &HFF
        outBuf(3) = numBytes
        For iter = 0 To numBytes - 1
            ' The payload starts at index 4, after opcode, address high, address low and count.
            ' With 60 bytes, indexes 4 to 63 are used.
            outBuf(iter + 4) = data(iter)
        Next

        If Not sendAndReceive(outBuf) Then
            debug("writeEeprom: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.eepromWriteResponse Then
            debug("writeEeprom: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(1) = 0 Then
            Return Release(UsbTransportStatus.Success)
        Else
            debug("writeEeprom: error received from target device")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If
    End Function
    ''' <summary>
    ''' Uses the same address and length rules as eepromWrite. The reply carries data from
    ''' rxBuffer(2). The caller's array is not resized here, so it must already hold numBytes
    ''' elements.
    ''' </summary>
    Public Function eepromRead(ByVal address As Integer, ByVal numBytes As Integer, ByRef data() As Byte) As UsbTransportStatus Implements IEV2400.eepromRead
        Dim outBuf() As Byte
        Dim iter As Integer

        debug("Entering readEeprom()")
        Lock("readEeprom")

        If Not mDeviceAttached Then
            debug("readEeprom: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If address < 0 Or address >= (8 * 1024) Then
            debug("readEeprom: invalid address: " & address)
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        If numBytes < 1 Or numBytes > 60 Then
            debug("readEeprom: invalid numBytes: " & numBytes)
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        If numBytes > (8 * 1024) - address Then
            debug("readEeprom: invalid numBytes")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.eepromRead
        outBuf(1) = (address >> 8) And &HFF
        outBuf(2) = address And &HFF
        outBuf(3) = numBytes

        If Not sendAndReceive(outBuf) Then
            debug("readEeprom: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.eepromReadResponse Then
            debug("readEeprom: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        ' The bytes are copied before the status byte is checked, so the caller's array is
        ' overwritten even when GeneralFailure is returned.
        For iter = 0 To numBytes - 1
            data(iter) = rxBuffer(iter + 2)
        Next

        If rxBuffer(1) = 0 Then
            Return Release(UsbTransportStatus.Success)
        Else
            debug("readEeprom: error received from target device")
            mStats.numGeneralFailure += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If
    End Function
    ''' <summary>
    ''' Sends 1 to enable PEC and 0 to disable it. Only the status byte in rxBuffer(1) decides the
    ''' outcome, mPecEnabled changes only on success, and no mStats counter is touched on any path.
    ''' </summary>
    Public Function setPecEnabled(ByVal enabled As Boolean) As UsbTransportStatus Implements IEV2400.setPecEnabled
        Dim outBuf() As Byte

        debug("Entering setPecEnabled()")
        Lock("setPecEnabled")

        If Not mDeviceAttached Then
            debug("setPecEnabled: adapter not attached")
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.enableDisablePec
        If enabled = True Then
            outBuf(1) = &H1
        Else
            outBuf(1) = &H0
        End If

        If Not sendAndReceive(outBuf) Then
            debug("setPecEnabled: driver error")
            Return Release(UsbTransportStatus.DriverError)
        End If

        ' A zero status is the only case that updates the cached PEC flag.
        If rxBuffer(1) = 0 Then
            mPecEnabled = enabled
            Return Release(UsbTransportStatus.Success)
        Else
            debug("setPecEnabled: invalid opcode in response from adapter")
            Return Release(UsbTransportStatus.GeneralFailure)
        End If

    End Function
    ''' <summary>
    ''' Returns the cached flag without locking or querying the adapter.
    ''' </summary>
    Public Function getPecEnabled() As Boolean Implements IEV2400.getPecEnabled
        Return mPecEnabled
    End Function
    ''' <summary>
    ''' Asks the adapter to run its self-test. A correct response code with a nonzero status byte is
    ''' reported as GeneralFailure and counted under numGeneralFailure.
    ''' </summary>
    Public Function boardTest() As UsbTransportStatus Implements IEV2400.boardTest
        Dim outBuf() As Byte

        debug("Entering boardTest()")
        Lock("boardTest")

        If Not mDeviceAttached Then
            debug("boardTest: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.boardTest
        If Not sendAndReceive(outBuf) Then
            debug("boardTest: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.boardTestResponse Then
            debug("boardTest: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(1) = 0 Then
            Return Release(UsbTransportStatus.Success)
        Else
            debug("boardTest: received error from adapter")
            mStats.numGeneralFailure += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If
    End Function
#End Region

#Region "I2C Functions"
    ''' <summary>
    ''' Writes 1 to 60 bytes to a 7-bit I2C address (1 to 127). The packet is opcode, address,
    ''' length and then the payload from index 3. data must hold at least dataLen bytes.
    ''' </summary>
    Public Function i2cWrite(ByVal address As Integer, ByVal dataLen As Integer, ByVal data() As Byte) As UsbTransportStatus Implements IEV2400.i2cWrite
        Dim outBuf() As Byte
        Dim iter As Integer


        debug("Entering i2cWrite()")
        Lock("i2cWrite")

        If Not mDeviceAttached Then
            debug("i2cWrite: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        ' 0 and anything above 127 are refused before the adapter is contacted.
        If address < 1 Or address > 127 Then
            debug("i2cWrite: invalid address: " & address)
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        If dataLen < 1 Or dataLen > 60 Then
            debug("i2cWrite: invalid length: " & dataLen)
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.i2cWrite
        outBuf(1) = address
        outBuf(2) = dataLen
        For iter = 0 To dataLen - 1
            outBuf(iter + 3) = data(iter)
        Next

        'Will now send the I2C Command
        If Not sendAndReceive(outBuf) Then
            debug("i2cWrite: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.i2cWriteResponse Then
            debug("i2cWrite: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        ' numI2cWrite is counted only for a transfer the target acknowledged. Every failure goes
        ' to one of the failure counters instead.
        If rxBuffer(1) = 0 Then
            mStats.numI2cWrite += 1
            Return Release(UsbTransportStatus.Success)
        Else
            debug("i2cWrite: error from target device")
            mStats.numGeneralFailure += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If

    End Function
    ''' <summary>
    ''' A read with nothing written first. A one-byte dummy array is passed with a write count of 0,
    ''' and the copy loop (0 To -1) never runs, so the dummy byte is never sent.
    ''' </summary>
    Public Function i2cRead(ByVal deviceAddress As Integer, ByVal numBytesToRead As Integer, ByRef dataRead() As Byte) As UsbTransportStatus Implements IEV2400.i2cRead
        Return i2cRead(deviceAddress, 0, New Byte() {&H0}, numBytesToRead, dataRead)
    End Function
    ''' <summary>
    ''' Performs a combined write-then-read: up to 60 bytes written (0 allowed) and then 1 to 60
    ''' bytes read, all in one exchange. For example, writing 1 byte 0x0A and reading 2 sends 33,
    ''' address, 1, 2, 0x0A. dataRead is not resized, so it must already hold numBytesToRead
    ''' elements.
    ''' </summary>
    Public Function i2cRead(ByVal deviceAddress As Integer, ByVal numBytesToWrite As Integer, ByVal dataWrite() As Byte, ByVal numBytesToRead As Integer, ByRef dataRead() As Byte) As UsbTransportStatus Implements IEV2400.i2cRead
        Dim outBuf() As Byte
        Dim iter As Integer

        debug("Entering i2cRead()")
        Lock("i2cRead")

        If Not mDeviceAttached Then
            debug("i2cRead: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If numBytesToWrite < 0 Or numBytesToWrite > 60 Then
            debug("i2cRead: invalid write length: " & numBytesToWrite)
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        If numBytesToRead < 1 Or numBytesToRead > 60 Then
            debug("i2cRead: invalid read length: " & numBytesToRead)
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.i2cRead
        outBuf(1) = deviceAddress
        outBuf(2) = numBytesToWrite
        outBuf(3) = numBytesToRead
        ' The write payload starts at index 4, after opcode, address, write count and read count.
        For iter = 0 To numBytesToWrite - 1
            outBuf(iter + 4) = dataWrite(iter)
        Next

        If Not sendAndReceive(outBuf) Then
            debug("i2cRead: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.i2cReadResponse Then
            debug("i2cRead: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        ' The status is checked before copying, so on failure dataRead is left as the caller
        ' passed it.
        If rxBuffer(1) <> 0 Then
            debug("i2cRead: error received from target device")
            mStats.numGeneralFailure += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If

        ' Read data starts at rxBuffer(2), immediately after the response code and status byte.
        For iter = 0 To numBytesToRead - 1
            dataRead(iter) = rxBuffer(iter + 2)
        Next

        mStats.numI2cRead += 1
        Return Release(UsbTransportStatus.Success)

    End Function
#End Region

#Region "SMBus Functions"
    ''' <summary>
    ''' Sends one data byte to an SMBus address. In this SMBus group, a target error returns
    ''' InvalidResponse but is counted under numGeneralFailure, and a wrong response code returns
    ''' DriverError.
    ''' </summary>
    Public Function sendByte(ByVal devAddr As Byte, ByVal data As Byte) As UsbTransportStatus Implements IEV2400.sendByte
        Dim outBuf() As Byte

        debug("Entering sendByte()")
        Lock("sendByte")

        If Not mDeviceAttached Then
            debug("sendByte: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        ' devAddr is a Byte, so this rejects 0 and 128 to 255.
        If devAddr < 1 Or devAddr > 127 Then
            debug("sendByte: invalid devAddr: " & devAddr)
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.smbusSendByte
        outBuf(1) = devAddr
        outBuf(2) = data
        If Not sendAndReceive(outBuf) Then
            debug("sendByte: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        ' The response code is checked first. Only then is the status byte read, and a nonzero
        ' status means the target refused.
        If rxBuffer(0) = UsbCommand.smbusSendByteResponse Then
            If rxBuffer(1) = 0 Then
                mStats.numSendByte += 1
                Return Release(UsbTransportStatus.Success)
            Else
                debug("sendByte: Error from target device")
                mStats.numGeneralFailure += 1
                Return Release(UsbTransportStatus.InvalidResponse)
            End If
        Else
            debug("sendByte: Invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

    End Function

    ''' <summary>
    ''' Sends a command byte followed by one data byte in a 4-byte packet: opcode, address, command,
    ''' data.
    ''' </summary>
    Public Function writeByte(ByVal devAddr As Byte, ByVal command As Byte, ByVal data As Byte) As UsbTransportStatus Implements IEV2400.writeByte
        Dim outBuf() As Byte

        debug("Entering writeByte()")
        Lock("writeByte")

        If Not mDeviceAttached Then
            debug("writeByte: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If devAddr < 1 Or devAddr > 127 Then
            debug("writeByte: invalid devAddr: " & devAddr)
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.smbusWriteByte
        outBuf(1) = devAddr
        outBuf(2) = command
        outBuf(3) = data

        If Not sendAndReceive(outBuf) Then
            debug("writeByte: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) = UsbCommand.smbusWriteByteResponse Then
            If rxBuffer(1) = 0 Then
                mStats.numWriteByte += 1
                Return Release(UsbTransportStatus.Success)
            Else
                debug("writeByte: error from target device")
                mStats.numGeneralFailure += 1
                Return Release(UsbTransportStatus.InvalidResponse)
            End If
        Else
            debug("writeByte: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If
    End Function

    ''' <summary>
    ''' Sends a 16-bit value for an SMBus command code. The low byte goes first on the wire.
    ''' </summary>
    Public Function writeWord(ByVal devAddr As Byte, ByVal command As Byte, ByVal dataHi As Byte, ByVal dataLo As Byte) As UsbTransportStatus Implements IEV2400.writeWord
        Dim outBuf() As Byte

        debug("Entering writeWord()")
        Lock("writeWord")

        If Not mDeviceAttached Then
            debug("writeWord: adpater not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If devAddr < 1 Or devAddr > 127 Then
            debug("writeWord: invalid devAddr: " & devAddr)
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.smbusWriteWord
        outBuf(1) = devAddr
        outBuf(2) = command
        ' The low byte is placed before the high byte. dataHi 0x12 with dataLo 0x34 gives
        ' outBuf(3) = 0x34 and outBuf(4) = 0x12.
        outBuf(3) = dataLo
        outBuf(4) = dataHi

        If Not sendAndReceive(outBuf) Then
            debug("writeWord: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) = UsbCommand.smbusWriteWordResponse Then
            If rxBuffer(1) = 0 Then
                mStats.numWriteWord += 1
                Return Release(UsbTransportStatus.Success)
            Else
                debug("writeWord: error from target device")
                mStats.numGeneralFailure += 1
                Return Release(UsbTransportStatus.InvalidResponse)
            End If
        Else
            debug("writeWord: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If
    End Function

    ''' <summary>
    ''' Sends 1 to 240 bytes to one command code as a series of USB transfers, each carrying at most
    ''' 60 payload bytes. A failure in any chunk returns at once, after earlier chunks have already
    ''' reached the adapter, and numBlockWrite is counted once for the whole block.
    ''' </summary>
    Public Function blockWrite(ByVal devAddr As Byte, ByVal command As Byte, ByVal len As Integer, ByRef data() As Byte) As UsbTransportStatus Implements IEV2400.blockWrite
        Dim outBuf() As Byte
        Dim numBytesLeft As Integer
        Dim iter, bufferIter, tempLen As Integer

        debug("Entering blockWrite()")
        Lock("blockWrite")

        If Not mDeviceAttached Then
            debug("blockWrite: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If devAddr < 1 Or devAddr > 127 Then
            debug("blockWrite: invalid devAddr: " & devAddr)
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        ' 240 is four full 60-byte chunks.
        If len < 1 Or len > 240 Then
            debug("blockWrite: invalid length: " & len)
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ' The length is checked against the array here, so the chunk loop below never reads past
        ' the end of data.
        If data.Length < len Then
            debug("blockWrite: invalid buffer length (too short): " & data.Length)
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.smbusBlockWrite
        outBuf(1) = devAddr
        outBuf(2) = command
        ' numBytesLeft counts down, while bufferIter walks forward through data and continues
        ' across chunks.
        numBytesLeft = len
        bufferIter = 0
        ' For len 130, three passes run, carrying 60, 60 and 10 bytes, and numBytesLeft goes 130,
        ' 70, 10 and then 0.
        Do While numBytesLeft > 0
            tempLen = numBytesLeft
            If numBytesLeft > 60 Then
                tempLen = 60
            End If
            For iter = 0 To tempLen - 1
                outBuf(iter + 4) = data(bufferIter)
                bufferIter += 1
            Next
            ' Byte 3 carries the count still outstanding, including this chunk, not the size of
            ' this chunk. In the 130-byte example it takes the values 130, 70 and 10 on successive
            ' transfers.
            outBuf(3) = numBytesLeft
            If Not sendAndReceive(outBuf) Then
                debug("blockWrite: driver error: sendAndReceive()")
                mStats.numDriverError += 1
                Return Release(UsbTransportStatus.DriverError)
            End If

            If rxBuffer(0) <> UsbCommand.smbusBlockWriteResponse Then
                debug("blockWrite: invalid response: incorrect op-code in response: " & rxBuffer(0))
                mStats.numDriverError += 1
                Return Release(UsbTransportStatus.InvalidResponse)
            End If

            ' Unlike the single-byte SMBus calls, a nonzero status in a block transfer is returned
            ' as DriverError.
            If rxBuffer(1) <> 0 Then
                mStats.numDriverError += 1
                debug("blockWrite: driver error: non-successful status: " & rxBuffer(1))
                Return Release(UsbTransportStatus.DriverError)
            End If

            numBytesLeft -= tempLen
        Loop
        mStats.numBlockWrite += 1
        Return Release(UsbTransportStatus.Success)
    End Function


    ''' <summary>
    ''' Reads one byte from the device without a command code. The byte arrives in rxBuffer(2) and
    ''' is stored in data only on success, so data is unchanged on any failure.
    ''' </summary>
    Public Function receiveByte(ByVal devAddr As Byte, ByRef data As Byte) As UsbTransportStatus Implements IEV2400.receiveByte
        Dim outBuf() As Byte

        debug("Enter receiveByte()")
        Lock("receiveByte")

        If Not mDeviceAttached Then
            debug("receiveByte: device not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If devAddr < 1 Or devAddr > 127 Then
            debug("receiveByte: invalid devAddr: " & devAddr)
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.smbusReceiveByte
        outBuf(1) = devAddr
        If Not sendAndReceive(outBuf) Then
            debug("receiveByte: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) = UsbCommand.smbusReceiveByteResponse Then
            If rxBuffer(1) = 0 Then
                data = rxBuffer(2)
                mStats.numReceiveByte += 1
                Return Release(UsbTransportStatus.Success)
            Else
                debug("receiveByte: error from target device")
                mStats.numGeneralFailure += 1
                Return Release(UsbTransportStatus.InvalidResponse)
            End If
        Else
            debug("receiveByte: invalid response code from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If
    End Function

    ''' <summary>
    ''' Reads one byte for a given command code. The packet is opcode, address, command, and the
    ''' result comes back in rxBuffer(2).
    ''' </summary>
    Public Function readByte(ByVal devAddr As Byte, ByVal command As Byte, ByRef data As Byte) As UsbTransportStatus Implements IEV2400.readByte
        Dim outBuf() As Byte

        debug("Entering readByte()")
        Lock("readByte")

        If Not mDeviceAttached Then
            debug("readByte: device not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If devAddr < 1 Or devAddr > 127 Then
            debug("readByte: invalid devAddr: " & devAddr)
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.smbusReadByte
        outBuf(1) = devAddr
        outBuf(2) = command
        If Not sendAndReceive(outBuf) Then
            debug("readByte: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) = UsbCommand.smbusReadByteResponse Then
            If rxBuffer(1) = 0 Then
                data = rxBuffer(2)
                mStats.numReadByte += 1
                Return Release(UsbTransportStatus.Success)
            Else
                debug("readByte: error from target device")
                mStats.numGeneralFailure += 1
                Return Release(UsbTransportStatus.InvalidResponse)
            End If
        Else
            debug("readByte: invalid opcode from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If
    End Function

    ''' <summary>
    ''' Reads a 16-bit value for a command code. The reply holds the low byte at rxBuffer(2) and the
    ''' high byte at rxBuffer(3).
    ''' </summary>
    Public Function readWord(ByVal devAddr As Byte, ByVal command As Byte, ByRef dataHi As Byte, ByRef dataLo As Byte) As UsbTransportStatus Implements IEV2400.readWord
        Dim outBuf() As Byte

        debug("Entering readWord()")
        Lock("readWord")

        If Not mDeviceAttached Then
            debug("readWord: device not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If devAddr < 1 Or devAddr > 127 Then
            debug("readWord: invalid devAddr: " & devAddr)
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.smbusReadWord
        outBuf(1) = devAddr
        outBuf(2) = command
        If Not sendAndReceive(outBuf) Then
            debug("readWord: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) = UsbCommand.smbusReadWordResponse Then
            If rxBuffer(1) = 0 Then
                ' Swaps the low-first wire order back into named halves. rxBuffer(2) = 0x34 and
                ' rxBuffer(3) = 0x12 give dataHi 0x12 and dataLo 0x34, which is the word 0x1234.
                dataHi = rxBuffer(3)
                dataLo = rxBuffer(2)
                mStats.numReadWord += 1
                Return Release(UsbTransportStatus.Success)
            Else
                debug("readWord: error from target device")
                mStats.numGeneralFailure += 1
                Return Release(UsbTransportStatus.InvalidResponse)
            End If
        Else
            mStats.numDriverError += 1
            debug("readWord: invalid opcode from adapter")
            Return Release(UsbTransportStatus.DriverError)
        End If
    End Function

    ''' <summary>
    ''' Reads a block whose total length the first reply reports in rxBuffer(2), with data from
    ''' rxBuffer(3). Up to 60 bytes come back per exchange, and when the total exceeds 60 the same
    ''' request is sent again up to three more times to collect the rest. On success, len holds the
    ''' reported total and data is a fresh array holding the bytes.
    ''' </summary>
    Public Function blockRead(ByVal devAddr As Byte, ByVal command As Byte, ByRef len As Integer, ByRef data() As Byte) As UsbTransportStatus Implements IEV2400.blockRead
        Dim outBuf() As Byte 'USB output buffer
        Dim i As Integer 'Used as an array index for copying data from the in buffer to the out buffer
        Dim bufferIter As Integer 'Used as an array index for copying data from the local buffer to the user's buffer
        Dim localBufferIter As Integer 'Used as an array index when copying data from the rx buffer to the local buffer
        Dim iterNum As Integer 'Used to loop multiple times
        Dim numIterations As Integer 'Used to loop multiple times, total number of times to loop
        Dim iterLen As Integer 'Used to temporarily hold the length of the data returned from the slave (1 Usb transport)
        Dim retLen As Integer 'Used to temporarily hold the length of the data returned from the slave (in the loops so far)

        debug("Entering readBlock()")
        Lock("readBlock")

        If Not mDeviceAttached Then
            debug("readBlock: device not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If devAddr < 1 Or devAddr > 127 Then
            debug("readBlock: invalid devAddr: " & devAddr)
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        ReDim outBuf(64)


        outBuf(0) = UsbCommand.smbusBlockRead
        outBuf(1) = devAddr
        outBuf(2) = command
        If Not sendAndReceive(outBuf) Then
            debug("readBlock: driver error, error in sendAndReceive()")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        'Check the response code
        If rxBuffer(0) <> UsbCommand.smbusBlockReadResponse Then
            mStats.numDriverError += 1
            debug("readBlock: driver error: wrong response op-code: " & rxBuffer(0))
            Return Release(UsbTransportStatus.InvalidResponse)
        End If

        'Check the status of the transaction
        If rxBuffer(1) <> 0 Then
            mStats.numDriverError += 1
            debug("readBlock: driver error: non-successful status from adapter: " & rxBuffer(1))
            Return Release(UsbTransportStatus.DriverError)
        End If

        'Ensure that the data buffer is large enough
        ReDim data(256)

        'How much did we actually read from the slave
        retLen = rxBuffer(2)
        'Don't overwrite the user's buffer
        If (retLen > 60) Then
            len = 60
        Else
            len = retLen
        End If

        'Initial receipt of data (60 bytes)
        For i = 0 To len - 1
            data(i) = rxBuffer(i + 3)
        Next

        ' A block of 60 bytes or fewer is complete after one exchange, and len already equals
        ' retLen.
        If retLen <= 60 Then
            mStats.numBlockRead += 1
            Return Release(UsbTransportStatus.Success)
        End If
        'Greater than 60 bytes we are going to have to do at least one or maybe even more loops
        If retLen > (60 * 3) Then
            numIterations = 3
        ElseIf retLen > (60 * 2) Then
            numIterations = 2
        Else
            numIterations = 1
        End If

        'Continue receiving the data
        'Continue the read
        outBuf(0) = UsbCommand.smbusBlockRead 'Start of Block Read
        outBuf(1) = devAddr 'Slave Address
        outBuf(2) = command 'Slave Command Byte
        bufferIter = 60
        For iterNum = 0 To numIterations - 1
            If Not sendAndReceive(outBuf) Then
                debug("readBlock: driver error")
                mStats.numDriverError += 1
                Return Release(UsbTransportStatus.DriverError)
            End If

            'Check the response code
            If rxBuffer(0) <> UsbCommand.smbusBlockReadResponse Then
                debug("blockRead: driver error: wrong response op-code: " & rxBuffer(0))
                mStats.numDriverError += 1
                Return Release(UsbTransportStatus.InvalidResponse)
            End If

            'Check the status of the transaction
            If rxBuffer(1) <> 0 Then
                mStats.numDriverError += 1
                debug("blockRead: driver error: non-successful status: " & rxBuffer(1))
                Return Release(UsbTransportStatus.DriverError)
            End If

            'Copy the data from the driver buffer into the user's buffer
            'Don't overwrite the user's buffer
            iterLen = rxBuffer(2)
            If (iterLen > 60) Then
                iterLen = 60
            End If
            For localBufferIter = 0 To iterLen - 1
                data(bufferIter) = rxBuffer(localBufferIter + 3)
                bufferIter += 1
            Next
        Next
        ' len is set to the total reported in the first reply, not to the count actually copied
        ' across the chunks.
        len = retLen
        mStats.numBlockRead += 1
        Return Release(UsbTransportStatus.Success)

    End Function
#End Region

#Region "GPIO Functions"
    ''' <summary>
    ''' Drives up to eight GPIO lines in one command. Only indexes 0 to 7 of each array are used,
    ''' and both arrays must have at least 8 elements. A level is sent only for lines whose mask
    ''' entry is True, and outBuf(2) carries a 0 for every other line.
    ''' </summary>
    Public Function gpioWrite(ByVal writeMask() As Boolean, ByVal writeLevel() As LogicLevel) As UsbTransportStatus Implements IEV2400.gpioWrite
        Dim outBuf() As Byte
        Dim outputMask As Byte
        Dim outputLevel As Byte
        Dim iter As Integer

        debug("Entering gpioWrite()")
        Lock("gpioWrite")

        If Not mDeviceAttached Then
            debug("gpioWrite: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If writeLevel.Length < 8 Or writeMask.Length < 8 Then
            debug("gpioWrite: writeLevel array too small")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        outputMask = 0
        outputLevel = 0
        ' Builds the two bit fields, with bit n standing for line n. With mask True at 0 and 2,
        ' and High only at 0, outputMask is 0x05 and outputLevel is 0x01.
        For iter = 0 To 7
            If writeMask(iter) Then
                ' Each bit is added at most once, so addition gives the same result as a bitwise
                ' Or. The largest total, 255, still fits in a Byte.
                outputMask = outputMask + (1 << iter)
                If writeLevel(iter) = LogicLevel.High Then
                    outputLevel = outputLevel + (1 << iter)
                End If
            End If
        Next

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.gpioWrite
        outBuf(1) = outputMask
        outBuf(2) = outputLevel

        If Not sendAndReceive(outBuf) Then
            debug("gpioWrite: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.gpioWriteResponse Then
            debug("gpioWrite: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(1) <> 0 Then
            debug("gpioWrite: error received from target device")
            mStats.numGeneralFailure += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If

        mStats.numGpioWrite += 1
        Return Release(UsbTransportStatus.Success)
    End Function

    ''' <summary>
    ''' Reads the levels of up to eight GPIO lines. readMask selects which lines the adapter is
    ''' asked about, but all eight readLevel entries are rewritten from the reply bit field in
    ''' rxBuffer(2).
    ''' </summary>
    Public Function gpioRead(ByVal readMask() As Boolean, ByRef readLevel() As LogicLevel) As UsbTransportStatus Implements IEV2400.gpioRead
        Dim outBuf() As Byte
        Dim outputMask As Byte
        Dim iter As Integer

        debug("Entering gpioRead()")
        Lock("gpioRead")

        If Not mDeviceAttached Then
            debug("gpioRead: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If readMask.Length < 8 Then
            debug("gpioRead: writeLevel array too small")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ' A short caller array is replaced with a 9-element one (indexes 0 to 8), so indexes 0 to
        ' 7 can always be written below.
        If readLevel.Length < 8 Then
            ReDim readLevel(8)
        End If

        outputMask = 0
        ' The mask is packed the same way as in gpioWrite, with bit n set when readMask(n) is
        ' True.
        For iter = 0 To 7
            If readMask(iter) Then
                outputMask = outputMask + (1 << iter)
            End If
        Next

        'Send the command
        ReDim outBuf(64)

        outBuf(0) = UsbCommand.gpioRead
        outBuf(1) = outputMask

        If Not sendAndReceive(outBuf) Then
            debug("gpioRead: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.gpioReadResponse Then
            debug("gpioRead: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(1) <> 0 Then
            debug("gpioRead: error received from target device")
            mStats.numGeneralFailure += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If

        'Get the data
        For iter = 0 To 7
            ' And gives an integer, which counts as True when nonzero, so only the bit for this
            ' line decides.
            If rxBuffer(2) And (1 << iter) Then
                'bit i was a high
                readLevel(iter) = LogicLevel.High
            Else
                'bit i was a low
                readLevel(iter) = LogicLevel.Low
            End If
        Next
        mStats.numGpioRead += 1
        Return Release(UsbTransportStatus.Success)
    End Function
#End Region

#Region "SPI Functions"
    ''' <summary>
    ''' Clocks numBytes bytes out to one of four slave-select lines and returns the same number of
    ''' bytes read back during the transfer, in a single exchange. The write data starts at
    ''' outBuf(3), and the read data comes back from rxBuffer(3).
    ''' </summary>
    Public Function spiWriteRead(ByVal slaveSelect As Integer, ByVal numBytes As Integer, ByVal writeData() As Byte, ByRef readData() As Byte) As UsbTransportStatus Implements IEV2400.spiWriteRead
        Dim outBuf() As Byte
        Dim iter As Integer
        Dim slaveSelectMask As Byte

        debug("Entering spiWriteRead()")
        Lock("spiWriteRead")

        If Not mDeviceAttached Then
            debug("spiWriteRead: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        'Make sure that the slave is ok
        If slaveSelect < 1 Or slaveSelect > 4 Then
            debug("spiWriteRead: Invalid slave number")
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.InvalidAddress)
        End If

        If numBytes < 1 Or numBytes > 60 Then
            debug("spiWriteRead: Invalid number of bytes to write/read")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ' Test to make sure read and write buffer is large enough
        If writeData.Length < numBytes Then
            debug("spiWriteRead: Write buffer too small")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If
        ' A short read array is replaced by one with numBytes + 1 elements. The caller sees the
        ' new array because the parameter is ByRef.
        If readData.Length < numBytes Then
            ReDim readData(numBytes)
        End If

        ' Maps slaves 1 to 4 onto bits 4 to 7: slave 1 gives 0x10, 2 gives 0x20, 3 gives 0x40 and
        ' 4 gives 0x80.
        slaveSelectMask = 1 << (slaveSelect + 3)

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.spiWriteRead
        outBuf(1) = slaveSelectMask
        outBuf(2) = numBytes

        For iter = 0 To numBytes - 1
            outBuf(iter + 3) = writeData(iter)
        Next

        If Not sendAndReceive(outBuf) Then
            debug("spiWriteRead: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.spiWriteReadResponse Then
            debug("spiWriteRead: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(1) <> 0 Then
            debug("spiWriteRead: error received from target device")
            mStats.numGeneralFailure += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If

        For iter = 0 To numBytes - 1
            readData(iter) = rxBuffer(iter + 3)
        Next

        mStats.numSpiWriteRead += 1
        Return Release(UsbTransportStatus.Success)
    End Function
#End Region

#Region "DQ Functions"
    ''' <summary>
    ''' Writes 1 to 60 bytes on a single-wire DQ bus of the chosen variant. The variant goes out as
    ''' its enum value (dq 0, hdq8 1, sdq 2) in outBuf(1), and the payload starts at outBuf(3).
    ''' </summary>
    Public Function dqWrite(ByVal type As DqType, ByVal numBytes As Integer, ByVal data() As Byte) As UsbTransportStatus Implements IEV2400.dqWrite
        Dim outBuf() As Byte
        Dim iter As Integer

        debug("Entering dqWrite()")
        Lock("dqWrite")

        If Not mDeviceAttached Then
            debug("dqWrite: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        ' Any other DqType value returns Invalid and is counted under numInvalidAddress.
        ' codeToString has no case for Invalid, so it renders this result as "Unknown Code".
        If (type <> DqType.dq) And (type <> DqType.hdq8) And (type <> DqType.sdq) Then
            debug("dqWrite: Incorrect DQ Type")
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.Invalid)
        End If

        If numBytes < 1 Or numBytes > 60 Then
            debug("dqWrite: Invalid number of bytes to write")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        If data.Length < numBytes Then
            debug("dqWrite: Write buffer too small")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.dqWrite
        outBuf(1) = type
        outBuf(2) = numBytes
        For iter = 0 To numBytes - 1
            outBuf(iter + 3) = data(iter)
        Next

        If Not sendAndReceive(outBuf) Then
            debug("dqWrite: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.dqWriteResponse Then
            debug("dqWrite: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(1) <> 0 Then
            debug("dqWrite: error received from target device")
            mStats.numGeneralFailure += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If

        mStats.numDqWrite += 1
        Return Release(UsbTransportStatus.Success)
    End Function
    ''' <summary>
    ''' Reads 1 to 60 bytes from a DQ bus of the chosen variant. The packet is opcode, variant,
    ''' count, and the returned bytes start at rxBuffer(3).
    ''' </summary>
    Public Function dqRead(ByVal type As DqType, ByVal numBytes As Integer, ByRef data() As Byte) As UsbTransportStatus Implements IEV2400.dqRead
        Dim outBuf() As Byte
        Dim iter As Integer

        debug("Entering dqRead()")
        Lock("dqRead")

        If Not mDeviceAttached Then
            debug("dqRead: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If (type <> DqType.dq) And (type <> DqType.hdq8) And (type <> DqType.sdq) Then
            debug("dqWrite: Incorrect DQ Type")
            mStats.numInvalidAddress += 1
            Return Release(UsbTransportStatus.Invalid)
        End If

        If numBytes < 1 Or numBytes > 60 Then
            debug("dqRead: Invalid number of bytes to read")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ' Replaces a short caller array with one of numBytes + 1 elements, so the copy loop below
        ' stays in range.
        If data.Length < numBytes Then
            ReDim data(numBytes)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.dqRead
        outBuf(1) = type
        outBuf(2) = numBytes

        If Not sendAndReceive(outBuf) Then
            debug("dqRead: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.dqReadResponse Then
            debug("dqRead: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(1) <> 0 Then
            debug("dqRead: error received from target device")
            mStats.numGeneralFailure += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If

        ' Copies only after the status byte is zero, so on failure data holds either the caller's
        ' bytes or the fresh zeroed array.
        For iter = 0 To numBytes - 1
            data(iter) = rxBuffer(iter + 3)
        Next

        mStats.numDqRead += 1
        Return Release(UsbTransportStatus.Success)
    End Function
#End Region

#Region "UART Functions"
    ''' <summary>
    ''' Sends 1 to 60 bytes out of the adapter's UART. The header is only opcode and count, so the
    ''' payload starts at outBuf(2).
    ''' </summary>
    Public Function uartWrite(ByVal numBytes As Integer, ByVal data() As Byte) As UsbTransportStatus Implements IEV2400.uartWrite
        Dim outBuf() As Byte
        Dim iter As Integer

        debug("Entering uartWrite()")
        Lock("uartWrite")

        If Not mDeviceAttached Then
            debug("uartWrite: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If numBytes < 1 Or numBytes > 60 Then
            debug("uartWrite: Invalid number of bytes to write")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        If data.Length < numBytes Then
            debug("uartWrite: Write buffer too small")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.uartWrite
        outBuf(1) = numBytes
        For iter = 0 To numBytes - 1
            outBuf(iter + 2) = data(iter)
        Next

        If Not sendAndReceive(outBuf) Then
            debug("uartWrite: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.uartWriteResponse Then
            debug("uartWrite: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(1) <> 0 Then
            debug("uartWrite: error received from target device")
            mStats.numGeneralFailure += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If

        mStats.numUartWrite += 1
        Return Release(UsbTransportStatus.Success)
    End Function

    ''' <summary>
    ''' Receives 1 to 60 UART bytes. Unlike the DQ and SPI replies, the data begins at rxBuffer(2),
    ''' right after the status byte.
    ''' </summary>
    Public Function uartRead(ByVal numBytes As Integer, ByRef data() As Byte) As UsbTransportStatus Implements IEV2400.uartRead
        Dim outBuf() As Byte
        Dim iter As Integer

        debug("Entering uartRead()")
        Lock("uartRead")

        If Not mDeviceAttached Then
            debug("uartRead: adapter not attached")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DeviceNotFound)
        End If

        If numBytes < 1 Or numBytes > 60 Then
            debug("uartRead: Invalid number of bytes to read")
            mStats.numInvalidLength += 1
            Return Release(UsbTransportStatus.InvalidLength)
        End If

        ' A short caller array is replaced with numBytes + 1 elements.
        If data.Length < numBytes Then
            ReDim data(numBytes)
        End If

        ReDim outBuf(64)

        outBuf(0) = UsbCommand.uartRead
        outBuf(1) = numBytes

        If Not sendAndReceive(outBuf) Then
            debug("uartRead: driver error")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(0) <> UsbCommand.uartReadResponse Then
            debug("uartRead: invalid opcode in response from adapter")
            mStats.numDriverError += 1
            Return Release(UsbTransportStatus.DriverError)
        End If

        If rxBuffer(1) <> 0 Then
            debug("uartRead: error received from target device")
            mStats.numGeneralFailure += 1
            Return Release(UsbTransportStatus.GeneralFailure)
        End If

        For iter = 0 To numBytes - 1
            data(iter) = rxBuffer(iter + 2)
        Next

        mStats.numUartRead += 1
        Return Release(UsbTransportStatus.Success)
    End Function
#End Region

#Region "Debug Functions"
    ''' <summary>
    ''' Turns file logging on or off. While capture is already on, an enable request returns True,
    ''' keeps the current file and ignores filename. StreamWriter(filename) creates the file or
    ''' overwrites an existing one. If opening fails, capture stays off and False is returned.
    ''' Disabling always returns True and closes the file only if one is open.
    ''' </summary>
    Public Function debugCapture(ByVal enabled As Boolean, ByVal filename As String) As Boolean Implements IEV2400.debugCapture
        'Are we enabling or disabling debug capture mode?
        If enabled Then
            'Enabling capture mode. If we are already capturing, return OK
            If mDebugCapture Then
                Return True
            End If
            ' The flag is raised before the file is opened, and the Catch block lowers it again if
            ' the open throws.
            mDebugCapture = True
            'Open the file for writing. If we can't open the file, return error
            Try
                mDebugFile = New System.IO.StreamWriter(filename)
                'Add a heading in file
                mDebugFile.WriteLine("IO Debug:")
                Return True
            Catch e As Exception
                If mDebugFile IsNot Nothing Then
                    mDebugFile.Close()
                End If
                mDebugCapture = False
                Return False
            End Try
        Else
            If mDebugCapture Then
                mDebugFile.Close()
                mDebugCapture = False
                Return True
            End If
            Return True
        End If

    End Function
#End Region

#Region "Utils"
    ''' <summary>
    ''' Turns a status code into display text through the ByRef str. Any value without a case falls
    ''' through to "Unknown Code"; UsbTransportStatus.Invalid, which the DQ methods return, is one
    ''' of these.
    ''' </summary>
    Public Sub codeToString(ByVal code As UsbTransportStatus, ByRef str As String)
        Select Case code
            Case UsbTransportStatus.Success
                str = "Success"
                Exit Sub
            Case UsbTransportStatus.GeneralFailure
                str = "General Failure"
                Exit Sub
            Case UsbTransportStatus.InvalidAddress
                str = "Invalid Address"
                Exit Sub
            Case UsbTransportStatus.InvalidLength
                str = "Invalid Data Length"
                Exit Sub
            Case UsbTransportStatus.InvalidResponse
                str = "Invalid Response from target"
                Exit Sub
            Case UsbTransportStatus.DriverError
                str = "Driver error"
                Exit Sub
            Case UsbTransportStatus.DeviceNotFound
                str = "Device Not Found"
                Exit Sub
            Case UsbTransportStatus.UnsupportedFeature
                str = "Unsupported Feature"
                Exit Sub
        End Select
        str = "Unknown Code"
    End Sub

    ''' <summary>
    ''' Asks the USB object directly, without locking and without updating mDeviceAttached. It can
    ''' therefore report True while the transfer methods still return DeviceNotFound, until register
    ''' is called.
    ''' </summary>
    Public Function targetAttached() As Boolean Implements IEV2400.targetAttached
        Return mUsbHid.deviceIsAttached()
    End Function

#End Region

    ''' <summary>
    ''' Performs the one USB round trip that every transfer method uses. It first zeroes rxBuffer
    ''' indexes 0 to 63, so no byte from an earlier reply survives into this one. It then logs the
    ''' outgoing buffer, exchanges 64 bytes with the adapter, logs the reply and returns True.
    ''' Callers must hold the mutex, because rxBuffer is shared.
    ''' </summary>
    Private Function sendAndReceive(ByVal inBuf() As Byte) As Boolean
        Dim iter As Integer
        mRetries = 0
        For iter = 0 To 63
            rxBuffer(iter) = 0
        Next
        debug_buffer("Sent: ", inBuf)
        mUsbHid.ReadAndWriteToDevice(inBuf, 64, rxBuffer)
        debug_buffer("Received: ", rxBuffer)
        Return True
    End Function

    ''' <summary>
    ''' Does nothing unless capture is on, so the many debug calls cost only a flag check when
    ''' logging is off.
    ''' </summary>
    Private Sub debug(ByVal str As String)
        If mDebugCapture Then
            mDebugFile.WriteLine(str)
        End If
    End Sub

    ''' <summary>
    ''' Formats every element as two hex digits followed by a dash. For example, bytes 0x20 and 0x05
    ''' with "Sent: " give "Sent: 20-05-". A 65-byte command buffer therefore logs 65 pairs.
    ''' </summary>
    Private Sub debug_buffer(ByVal descr As String, ByVal buffer() As Byte)
        Dim str As New System.Text.StringBuilder
        str.Append(descr)
        For Each b As Byte In buffer
            str.Append(b.ToString("X2") & "-")
        Next
        debug(str.ToString())
    End Sub

    ''' <summary>
    ''' WaitOne blocks until no other thread holds the mutex. Because a Mutex is re-entrant, the
    ''' owning thread must call ReleaseMutex once for every WaitOne.
    ''' </summary>
    Private Sub Lock(ByRef source As String)
        mMutex.WaitOne()
    End Sub
    ''' <summary>
    ''' Frees the mutex and passes the status through unchanged, so one Return statement can both
    ''' unlock and report. It must run on the same thread that called Lock, because
    ''' Mutex.ReleaseMutex throws on a thread that does not own it.
    ''' </summary>
    Private Function Release(ByVal status As UsbTransportStatus) As UsbTransportStatus
        mMutex.ReleaseMutex()
        Return status
    End Function
    Private Function Release(ByVal status As Boolean) As Boolean
        mMutex.ReleaseMutex()
        Return status
    End Function

#Region "Statistics"
    ''' <summary>
    ''' Running counts kept per instance. The per-operation fields count only acknowledged
    ''' successes. numInvalidAddress and numInvalidLength count arguments refused before any USB
    ''' traffic. numDriverError also covers a detached adapter and unexpected response codes, and
    ''' numGeneralFailure covers refusals from the target or adapter.
    ''' </summary>
    Public Structure StatsBlock
        Dim numI2cWrite As Integer
        Dim numI2cRead As Integer
        Dim numSendByte As Integer
        Dim numWriteByte As Integer
        Dim numWriteWord As Integer
        Dim numBlockWrite As Integer
        Dim numReceiveByte As Integer
        Dim numReadByte As Integer
        Dim numReadWord As Integer
        Dim numBlockRead As Integer
        Dim numGpioWrite As Integer
        Dim numGpioRead As Integer
        Dim numSpiWriteRead As Integer
        Dim numDqWrite As Integer
        Dim numDqRead As Integer
        Dim numUartWrite As Integer
        Dim numUartRead As Integer
        Dim numGeneralFailure As Integer
        Dim numInvalidAddress As Integer
        Dim numInvalidLength As Integer
        Dim numDriverError As Integer
    End Structure

    ''' <summary>
    ''' Zeroes all 21 counters one by one. A field added to StatsBlock must also be added here, or
    ''' it will keep its count across a clear.
    ''' </summary>
    Public Sub clearStatistics()
        mStats.numReceiveByte = 0
        mStats.numReadByte = 0
        mStats.numReadWord = 0
        mStats.numBlockRead = 0
        mStats.numSendByte = 0
        mStats.numWriteByte = 0
        mStats.numWriteWord = 0
        mStats.numBlockWrite = 0

        mStats.numI2cWrite = 0
        mStats.numI2cRead = 0

        mStats.numGpioWrite = 0
        mStats.numGpioRead = 0

        mStats.numSpiWriteRead = 0

        mStats.numDqWrite = 0
        mStats.numDqRead = 0

        mStats.numUartWrite = 0
        mStats.numUartRead = 0

        mStats.numGeneralFailure = 0
        mStats.numInvalidAddress = 0
        mStats.numInvalidLength = 0
        mStats.numDriverError = 0

    End Sub
    ''' <summary>
    ''' StatsBlock is a structure, so the caller receives a copy. Operations after this call do not
    ''' change the copy the caller holds.
    ''' </summary>
    Public Sub getStatistics(ByRef s As StatsBlock)
        s = mStats
    End Sub

#End Region

#Region "Enums"
    ''' <summary>
    ''' Sent as the byte 0 or 1 in the setBusSpeed request.
    ''' </summary>
    Public Enum BusSpeed As Integer
        Speed100KHz
        Speed400KHz
    End Enum

    ''' <summary>
    ''' These values go to the adapter as the variant byte: 0, 1 and 2.
    ''' </summary>
    Public Enum DqType As Integer
        dq
        hdq8
        sdq
    End Enum

    Public Enum LogicLevel As Integer
        Low
        High
    End Enum
    ''' <summary>
    ''' Matches the position of the byte returned in rxBuffer(1) by getCapabilities.
    ''' </summary>
    Public Enum Id As Integer
        EvMini
        EvHighSpeed
        EvEvalPlatform
    End Enum
    ''' <summary>
    ''' OpenDrain is sent as 0 and Ohm10k as 1, one byte for each pull-up line.
    ''' </summary>
    Public Enum ResistorValue As Integer
        OpenDrain
        Ohm10k
    End Enum

    ''' <summary>
    ''' Request opcodes go in byte 0 of each command, and response opcodes are expected in
    ''' rxBuffer(0). Each response equals its request plus 128: getVersion 1 pairs with 129, and
    ''' i2cWrite 32 pairs with 160. The two lists must keep the same order for this to hold.
    ''' </summary>
    Public Enum UsbCommand As Integer
        getCapabliities
        getVersion
        setBusSpeed
        setPullUpResistors
        eepromWrite
        eepromRead
        enableDisablePec
        boardTest
        ''' <summary>
        ''' The bus operations restart at 32, so i2cRead is 33 and the list continues in order up to
        ''' uartRead at 48.
        ''' </summary>
        i2cWrite = 32
        i2cRead
        smbusSendByte
        smbusWriteByte
        smbusWriteWord
        smbusBlockWrite
        smbusReceiveByte
        smbusReadByte
        smbusReadWord
        smbusBlockRead
        gpioWrite
        gpioRead
        spiWriteRead
        dqWrite
        dqRead
        uartWrite
        uartRead

        ''' <summary>
        ''' Board responses run from 128 to 135, matching requests 0 to 7.
        ''' </summary>
        getCapabilitiesResponse = 128
        getVersionResponse
        setBusSpeedResponse
        setPullUpResistorsResponse
        eepromWriteResponse
        eepromReadResponse
        enableDisablePecResponse
        boardTestResponse
        ''' <summary>
        ''' Bus-operation responses run from 160 to 176, matching requests 32 to 48 in the same
        ''' order.
        ''' </summary>
        i2cWriteResponse = 160
        i2cReadResponse
        smbusSendByteResponse
        smbusWriteByteResponse
        smbusWriteWordResponse
        smbusBlockWriteResponse
        smbusReceiveByteResponse
        smbusReadByteResponse
        smbusReadWordResponse
        smbusBlockReadResponse
        gpioWriteResponse
        gpioReadResponse
        spiWriteReadResponse
        dqWriteResponse
        dqReadResponse
        uartWriteResponse
        uartReadResponse
    End Enum


#End Region
End Class
