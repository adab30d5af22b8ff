''' <summary>
''' UsbHid's handling of device changes and of the exceptions that it catches, against the
''' stand-in in stubs/, whose two interfaces have these paths.
''' </summary>
Public Class UsbHidTests
    Private Const AdapterPath As String = "\\?\hid#vid_0451&pid_5f00#6&4d5e6f&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}"
    Private Const OtherPath As String = "\\?\hid#vid_1234&pid_0001#6&1a2b3c&0&0000#{4d1e55b2-f16f-11cf-88cb-001111000030}"

    <Fact>
    Public Sub ReplugIsFoundByTheNextExchange()
        Dim hid As New UsbHid()
        Dim request(64) As Byte
        Assert.True(hid.deviceIsAttached())
        deviceChange(hid, &H8004, OtherPath)
        Assert.True(hid.deviceIsAttached())
        deviceChange(hid, &H8004, AdapterPath)
        Assert.False(hid.deviceIsAttached())
        Assert.False(hid.deviceAttached())
        ' Another device arriving does not bring the adapter back.
        deviceChange(hid, &H8000, OtherPath)
        Assert.False(hid.deviceIsAttached())
        deviceChange(hid, &H8000, AdapterPath)
        Assert.True(hid.deviceIsAttached())
        Array.Clear(rxBuffer, 0, rxBuffer.Length)
        request(0) = EV2400.UsbCommand.getVersion
        hid.ReadAndWriteToDevice(request, 64, rxBuffer)
        Assert.Equal(Of Byte)(EV2400.UsbCommand.getVersionResponse, rxBuffer(0))
        Assert.True(hid.deviceAttached())
        Environment.SetEnvironmentVariable("EV2400_STUB_UNPLUGGED", "1")
        Try
            Assert.False(New UsbHid().deviceAttached())
        Finally
            Environment.SetEnvironmentVariable("EV2400_STUB_UNPLUGGED", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub CaughtExceptionIsWrittenToStandardError()
        Dim hid As New UsbHid()
        Dim errors As New IO.StringWriter()
        Dim standardError As IO.TextWriter = Console.Error
        Console.SetError(errors)
        Try
            ' One byte where 64 are to be sent.
            hid.ReadAndWriteToDevice(New Byte() {1}, 64, rxBuffer)
        Finally
            Console.SetError(standardError)
        End Try
        Assert.Equal("ExchangeInputAndOutputReports: " & New IndexOutOfRangeException().Message & Environment.NewLine, errors.ToString())
    End Sub

    ''' <summary>
    ''' Hands hid a WM_DEVICECHANGE whose LParam holds a DEV_BROADCAST_DEVICEINTERFACE for path,
    ''' with the path at offset 28 in the platform's character set.
    ''' </summary>
    Private Sub deviceChange(ByVal hid As UsbHid, ByVal wParam As Integer, ByVal path As String)
        Dim name() As Byte = If(Marshal.SystemDefaultCharSize = 2, Text.Encoding.Unicode, Text.Encoding.UTF8).GetBytes(path & vbNullChar)
        Dim broadcast As IntPtr = Marshal.AllocHGlobal(28 + name.Length)
        Try
            Marshal.WriteInt32(broadcast, 0, 28 + name.Length)
            Marshal.WriteInt32(broadcast, 4, 5)
            Marshal.Copy(name, 0, IntPtr.Add(broadcast, 28), name.Length)
            hid.OnDeviceChange(Message.Create(IntPtr.Zero, &H219, New IntPtr(wParam), broadcast))
        Finally
            Marshal.FreeHGlobal(broadcast)
        End Try
    End Sub
End Class
