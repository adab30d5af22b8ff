Imports System.Runtime.InteropServices.Marshal

''' <summary>
''' Owns the connection to one HID adapter, matched by vendor &amp;H451 and product &amp;H5F00.
''' HIDHandle answers attribute and feature calls, ReadHandle takes input reports and
''' WriteHandle sends output reports.
''' </summary>
Public Class UsbHid
    Dim DeviceNotificationHandle As IntPtr
    Dim ExclusiveAccess As Boolean
    Dim HIDHandle As Integer
    Dim HIDUsage As String
    Dim MyDeviceDetected As Boolean
    Dim MyDevicePathName As String
    Dim MyHID As New Hid
    Dim MyUsbEventHandler As UsbEventHandler
    Dim ReadHandle As Integer = FileIOApiDeclarations.INVALID_HANDLE_VALUE
    Dim WriteHandle As Integer = FileIOApiDeclarations.INVALID_HANDLE_VALUE
    Dim TransportDeviceDetected As Boolean = False
    Private MyDebugging As New Debugging
    Private MyDeviceManagement As New DeviceManagement
    Private Delegate Sub ReadInputReportDelegate _
      (ByVal readHandle As Integer, _
       ByVal hidHandle As Integer, _
       ByVal writeHandle As Integer, _
       ByRef myDeviceDetected As Boolean, _
       ByRef readBuffer() As Byte, _
       ByRef success As Boolean)

    Sub New()
        ' The event handler must exist before FindTheHid, which passes its window handle to
        ' RegisterForDeviceNotifications.
        MyUsbEventHandler = New UsbEventHandler(Me)
        MyHID = New Hid()
        Try
            ' A missing adapter or a failure while opening it does not stop construction.
            ' MyDeviceDetected then stays False and the next transfer searches again.
            Call FindTheHid()
        Catch ex As Exception
            HandleException("UsbHid ctor", ex)
        End Try
    End Sub

    Friend Sub OnDeviceChange(ByVal m As Message)
        Try
            ' &H8000 is DBT_DEVICEARRIVAL and &H8004 is DBT_DEVICEREMOVECOMPLETE from
            ' WM_DEVICECHANGE.
            If m.WParam.ToInt32 = &H8000 Then
                If MyDeviceManagement.DeviceNameMatch(m, MyDevicePathName) Then
                    TransportDeviceDetected = True
                End If
            ElseIf m.WParam.ToInt32 = &H8004 Then
                ' Removal only clears the flags and closes the handles when the removed path
                ' matches our device, so unplugging another HID has no effect.
                If MyDeviceManagement.DeviceNameMatch(m, MyDevicePathName) Then
                    MyDeviceDetected = False
                    TransportDeviceDetected = False
                    FileIOApiDeclarations.CloseHandle(HIDHandle)
                    FileIOApiDeclarations.CloseHandle(ReadHandle)
                    FileIOApiDeclarations.CloseHandle(WriteHandle)
                    HIDHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE
                    ReadHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE
                    WriteHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE
                End If
            End If
        Catch ex As Exception
            HandleException("OnDeviceChange()", ex)
        End Try
    End Sub

    Public Function FindTheHid() As Boolean
        Dim detected As Boolean
        ' Room for 128 paths, and the search loop below stops after index 127.
        Dim DevicePathName(127) As String
        Dim Result As Boolean
        Dim HidGuid As System.Guid
        Dim MemberIndex As Integer
        Dim myProductID As Int16
        Dim myVendorID As Int16
        Dim Security As FileIOApiDeclarations.SECURITY_ATTRIBUTES

        Try
            ' ***
            ' API function: HidD_GetHidGuid

            ' Purpose: Gets the GUID for all system HIDs.

            ' Accepts: A System.Guid object for storing the GUID.
            ' ***

            HidGuid = System.Guid.Empty
            MyDeviceDetected = False
            Security.lpSecurityDescriptor = 0
            Security.bInheritHandle = CInt(True)
            Security.nLength = Len(Security)
            myVendorID = &H451
            myProductID = &H5F00

            HidApiDeclarations.HidD_GetHidGuid(HidGuid)

            ' ***
            ' API function: FileIOApiDeclarations.CreateFile

            ' Purpose: Obtains a handle to a device. Used here to find out if the device is
            ' currently attached. Also used to obtain a device handle for
            ' HidD_xxx API functions

            ' Accepts:
            ' A null-terminated string that forms the device's pathname.
            ' Win32 constants.
            '
            ' Returns: a handle or INVALID_HANDLE_VALUE
            ' ***

            detected = MyDeviceManagement.FindDeviceFromGuid(HidGuid, DevicePathName)

            ' ***
            ' If devices with the correct GUID were found, for each detected device,
            ' compare its VID and PID with those of the target device.
            ' ***

            If (detected) Then
                MemberIndex = 0

                ' Each candidate is opened with access 0, enough to query attributes even
                ' while another program holds the device for reading or writing.
                Do
                    'The next line creates a handle for the Device.
                    '  **API function: FileIOApiDeclarations.CreateFile (Windows API through VB)
                    '  Retrieves a handle to a device
                    HIDHandle = FileIOApiDeclarations.CreateFile(DevicePathName(MemberIndex), 0, FileIOApiDeclarations.FILE_SHARE_READ Or FileIOApiDeclarations.FILE_SHARE_WRITE, Security, FileIOApiDeclarations.OPEN_EXISTING, 0, 0)
                    If (HIDHandle <> FileIOApiDeclarations.INVALID_HANDLE_VALUE) Then
                        ' ***
                        ' API function: HidD_GetAttributes

                        ' Purpose: retrieves the device's vendor ID, product ID,
                        ' and version number.

                        ' Accepts: a device handle and
                        ' the address of a HIDD_ATTRIBUTES structure.

                        ' The function sets the Size property of HIDD_ATTRIBUTES.
                        ' ***

                        MyHID.DeviceAttributes.Size = SizeOf(MyHID.DeviceAttributes)

                        Result = HidApiDeclarations.HidD_GetAttributes(HIDHandle, MyHID.DeviceAttributes)

                        ' ***
                        ' API function: CloseHandle

                        ' Purpose: Closes open object handles.

                        ' Accepts: an open object handle.

                        ' Returns: True on success, False on failure.
                        ' ***

                        If (Result) Then
                            ' On a match HIDHandle is left open and reused later for
                            ' capabilities, input buffer count and feature reports. Every
                            ' non-matching handle is closed.
                            If (MyHID.DeviceAttributes.VendorID = myVendorID And MyHID.DeviceAttributes.ProductID = myProductID) Then
                                MyDeviceDetected = True
                                MyDevicePathName = DevicePathName(MemberIndex)
                            Else
                                MyDeviceDetected = False
                                Result = FileIOApiDeclarations.CloseHandle(HIDHandle)
                            End If
                        Else
                            MyDeviceDetected = False
                            Result = FileIOApiDeclarations.CloseHandle(HIDHandle)
                        End If
                    End If

                    ' ***********************
                    '   CHECK FOR ANOTHER DEVICE
                    ' ***********************
                    MemberIndex = MemberIndex + 1
                    ' check for last device
                Loop Until (MyDeviceDetected) Or (MemberIndex = UBound(DevicePathName) + 1)
            End If

            ' ****
            '  DEVICE FOUND - FROM HERE ON WE DON'T CARE WHICH DEVICE NUMBER IT IS (and we don't have to.)

            If (MyDeviceDetected) Then
                ' *** Must be ready to receive WM_DEVICECHANGE messages
                '     BEFORE calling RegisterDeviceNotification()
                '     or the device could be removed before you're set
                Dim registerForDeviceNotificationsSuccess As Boolean

                ' Messages go to MyUsbEventHandler, which calls OnDeviceChange with them.
                registerForDeviceNotificationsSuccess = MyDeviceManagement.RegisterForDeviceNotifications(MyDevicePathName, MyUsbEventHandler.Handle, HidGuid, DeviceNotificationHandle)

                '   Get the device's capablities and report sizes.
                MyHID.Capabilities = MyHID.GetDeviceCapabilities(HIDHandle)
                ' If registration fails, no read or write handle is opened, yet the function
                ' still returns True because the device matched.
                If registerForDeviceNotificationsSuccess Then
                    ' ***
                    '   Get the Usage for the device.
                    HIDUsage = MyHID.GetHIDUsage(MyHID.Capabilities)
                    ' Sets the input buffer count on HIDHandle before the read handle is
                    ' opened.
                    GetInputReportBufferSize()
                    ' ***
                    ReadHandle = FileIOApiDeclarations.CreateFile(MyDevicePathName, FileIOApiDeclarations.GENERIC_READ, FileIOApiDeclarations.FILE_SHARE_READ Or FileIOApiDeclarations.FILE_SHARE_WRITE, Security, FileIOApiDeclarations.OPEN_EXISTING, FileIOApiDeclarations.FILE_FLAG_OVERLAPPED, 0)
                    ' ***

                    If (ReadHandle = FileIOApiDeclarations.INVALID_HANDLE_VALUE) Then
                        ' ***
                        '   The device is in use by another application.
                        ' ***

                        ExclusiveAccess = True
                    Else
                        '   The device wasn't detected in use.
                        ' ***
                        '   Get a handle for writing Output reports.
                        WriteHandle = FileIOApiDeclarations.CreateFile(MyDevicePathName, FileIOApiDeclarations.GENERIC_WRITE, FileIOApiDeclarations.FILE_SHARE_READ Or FileIOApiDeclarations.FILE_SHARE_WRITE, Security, FileIOApiDeclarations.OPEN_EXISTING, 0, 0)

                        ' Drops any input reports queued before this point, so the first read
                        ' answers the first write.
                        MyHID.FlushQueue(ReadHandle)
                        ' Set only after the read handle opened; OnDeviceChange clears it on
                        ' removal.
                        TransportDeviceDetected = True
                    End If
                End If
            End If
            ' True means a device with the right IDs was found, not that the read and write
            ' handles are usable.
            Return MyDeviceDetected
        Catch ex As Exception
            HandleException("FindTheHid()", ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reports the flag kept by FindTheHid and OnDeviceChange, not the state of the handles.
    ''' </summary>
    Public Function deviceIsAttached() As Boolean
        If Me.TransportDeviceDetected Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Copies buf(0) through buf(length), which is length + 1 bytes, and puts the same bytes of
    ''' the feature report read back into them. So buf needs at least length + 1 elements and
    ''' length must be at most FeatureReportByteLength - 1.
    ''' </summary>
    Private Sub ExchangeFeatureReports(buf() As Byte, length As Integer)
        Dim myFR As Hid.InFeatureReport
        Dim writeFRresult As Boolean
        Dim myFROUT As Hid.OutFeatureReport
        Try
            myFR = New Hid.InFeatureReport
            Dim inFRbuffer() As Byte
            myFROUT = New Hid.OutFeatureReport
            Dim outFRbuffer() As Byte

            If MyHID.Capabilities.FeatureReportByteLength > 0 Then
                ReDim outFRbuffer(MyHID.Capabilities.FeatureReportByteLength - 1)
                For i = 0 To length
                    outFRbuffer(i) = buf(i)
                Next
                writeFRresult = myFROUT.Write(outFRbuffer, HIDHandle)
                If MyHID.Capabilities.FeatureReportByteLength > 0 Then
                    ReDim inFRbuffer(MyHID.Capabilities.FeatureReportByteLength - 1)
                End If
                ' ***
                ' Uses HidD_GetFeature to read a Feature report
                ' ***
                myFR.Read(ReadHandle, HIDHandle, WriteHandle, MyDeviceDetected, inFRbuffer, writeFRresult)
                If writeFRresult Then
                    For i = 0 To length
                        buf(i) = inFRbuffer(i)
                    Next
                End If
            End If
        Catch ex As Exception
            HandleException("ExchangeFeatureReports()", ex)
        End Try
    End Sub



    ''' <summary>
    ''' Byte 0 of the output report is report ID 0, and buf(0..length-1) fills bytes 1..length.
    ''' With a 65-byte report, length can be at most 64, and unused bytes stay 0.
    ''' </summary>
    Public Sub ExchangeInputAndOutputReports(ByVal buf() As Byte, ByVal length As Integer, ByRef InputReportBuffer() As Byte, Optional ByVal inLength As Integer = 0)
        Try

            Dim writeIRresult As Boolean = False
            Dim i As Integer

            ' Nothing is sent or read unless both handles are valid.
            If ReadHandle <> FileIOApiDeclarations.INVALID_HANDLE_VALUE And WriteHandle <> FileIOApiDeclarations.INVALID_HANDLE_VALUE Then

                ' Get an Input report
                If MyHID.Capabilities.OutputReportByteLength > 0 Then
                    Dim OutputReportBuffer() As Byte
                    ReDim OutputReportBuffer(MyHID.Capabilities.OutputReportByteLength - 1)

                    ' ---- Fill report with data from txBuffer here
                    OutputReportBuffer(0) = 0
                    For i = 1 To length
                        OutputReportBuffer(i) = buf(i - 1)
                    Next
                    ' ----

                    Dim MyOutputReport As Hid.OutputReport
                    MyOutputReport = New Hid.OutputReport
                    writeIRresult = MyOutputReport.Write(OutputReportBuffer, WriteHandle)

                End If

                ' Reset so the copy below depends only on the input read succeeding, not on
                ' the write.
                writeIRresult = False

                If MyHID.Capabilities.InputReportByteLength > 0 Then
                    ' Set the size of the Input report buffer.
                    ' ----
                    ReDim InputReportBuffer(MyHID.Capabilities.InputReportByteLength - 1)
                    ' ----
                    Dim MyInputReport As Hid.InputReport
                    MyInputReport = New Hid.InputReport

                    MyInputReport.Read(ReadHandle, HIDHandle, WriteHandle, MyDeviceDetected, InputReportBuffer, writeIRresult)
                End If

                If writeIRresult = True Then
                    ' Drops the report ID byte, so rxBuffer(0) receives InputReportBuffer(1).
                    For i = 1 To UBound(InputReportBuffer)
                        rxBuffer(i - 1) = InputReportBuffer(i)
                    Next i
                End If

            End If
        Catch ex As Exception
            HandleException("ExchangeInputAndOutputReports", ex)
        End Try


    End Sub

    ''' <summary>
    ''' Asks the HID driver to queue up to 64 input reports on HIDHandle.
    ''' </summary>
    Private Sub GetInputReportBufferSize()
        Try
            Dim inputBufferSize As Int32
            inputBufferSize = 64
            MyHID.SetNumberOfInputBuffers(HIDHandle, inputBufferSize)
        Catch ex As Exception
            HandleException("GetInputReportBufferSize()", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Completion callback for a delegate-based read. EndInvoke returns the ByRef buffer and
    ''' success flag, and only a completed, successful read is copied.
    ''' </summary>
    Private Sub GetInputReportData(ByVal ar As IAsyncResult)
        Try
            Dim asyncResult As ReadInputReportDelegate
            Dim i As Integer
            Dim inputReportBuffer() As Byte
            Dim success As Boolean


            asyncResult = CType(ar.AsyncState, ReadInputReportDelegate)
            asyncResult.EndInvoke(MyDeviceDetected, inputReportBuffer, success, ar)
            If ar.IsCompleted And success = True Then

                For i = 1 To UBound(inputReportBuffer)
                    rxBuffer(i - 1) = inputReportBuffer(i)
                Next i

                Exit Sub
            Else
                Exit Sub
            End If

        Catch ex As Exception
            HandleException("GetInputReportData()", ex)
        End Try
    End Sub

    Friend Sub ReadAndWriteToDevice(buf() As Byte, length As Integer, ByRef inBuf As Byte())

        Try
            ' After a removal has cleared MyDeviceDetected, the next transfer searches for the
            ' adapter again before exchanging reports.
            If MyDeviceDetected = False Then
                MyDeviceDetected = FindTheHid()
            End If

            If MyDeviceDetected Then
                ExchangeInputAndOutputReports(buf, length, inBuf)
            End If

        Catch ex As Exception
            HandleException("ReadAndWriteToDevice()", ex)
        End Try

    End Sub

    Public Shared Sub HandleException(ByVal moduleName As String, ByVal e As Exception)
        Console.Error.WriteLine(moduleName & ": " & e.Message)
    End Sub

    ''' <summary>
    ''' Checks the read and write handles, unlike deviceIsAttached, which only reads the
    ''' detection flag.
    ''' </summary>
    Public Function deviceAttached() As Boolean
        If (ReadHandle <> FileIOApiDeclarations.INVALID_HANDLE_VALUE) And (WriteHandle <> FileIOApiDeclarations.INVALID_HANDLE_VALUE) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
