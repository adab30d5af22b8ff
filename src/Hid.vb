''' <summary>
''' The adapter's attributes and report sizes, and the reports exchanged with it.
''' </summary>
Friend Class Hid
    Public Capabilities As HIDP_CAPS
    Public DeviceAttributes As HIDD_ATTRIBUTES

    ''' <summary>
    ''' How long InputReport.Read waits for a reply, in milliseconds.
    ''' </summary>
    Private Const ReadTimeout As Integer = 3000

#Region "Device"
    Public Function GetDeviceCapabilities(ByVal hidHandle As Integer) As HIDP_CAPS
        Dim preparsedData As IntPtr
        Dim myCapabilities As HIDP_CAPS
        If HidD_GetPreparsedData(hidHandle, preparsedData) Then
            HidP_GetCaps(preparsedData, myCapabilities)
            HidD_FreePreparsedData(preparsedData)
        End If
        Return myCapabilities
    End Function

    ''' <summary>
    ''' The usage page and usage in hex, such as "Usage page FF00, usage 1".
    ''' </summary>
    Public Function GetHIDUsage(ByVal myCapabilities As HIDP_CAPS) As String
        Return "Usage page " & Hex(myCapabilities.UsagePage) & ", usage " & Hex(myCapabilities.Usage)
    End Function

    Public Function SetNumberOfInputBuffers(ByVal hidHandle As Integer, ByVal numberOfBuffers As Integer) As Boolean
        Return HidD_SetNumInputBuffers(hidHandle, numberOfBuffers)
    End Function

    ''' <summary>
    ''' Drops the input reports that the driver has queued.
    ''' </summary>
    Public Function FlushQueue(ByVal hidHandle As Integer) As Boolean
        Return HidD_FlushQueue(hidHandle)
    End Function
#End Region

#Region "Reports"
    ''' <summary>
    ''' Reads one input report from the overlapped read handle. success is False when no report
    ''' arrives within ReadTimeout.
    ''' </summary>
    Public Class InputReport
        Public Sub Read(ByVal readHandle As Integer, ByVal hidHandle As Integer, ByVal writeHandle As Integer, ByRef myDeviceDetected As Boolean, ByRef readBuffer() As Byte, ByRef success As Boolean)
            Dim eventObject As IntPtr = CreateEvent(IntPtr.Zero, False, False, "")
            Dim hidOverlapped As New OVERLAPPED
            Dim overlappedBuffer As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(hidOverlapped))
            Dim reportBuffer As IntPtr = Marshal.AllocHGlobal(readBuffer.Length)
            Dim numberOfBytesRead As Integer
            Try
                hidOverlapped.hEvent = eventObject
                Marshal.StructureToPtr(hidOverlapped, overlappedBuffer, False)
                ReadFile(readHandle, reportBuffer, readBuffer.Length, numberOfBytesRead, overlappedBuffer)
                success = WaitForSingleObject(eventObject, ReadTimeout) = WAIT_OBJECT_0
                If success Then
                    Marshal.Copy(reportBuffer, readBuffer, 0, readBuffer.Length)
                Else
                    ' The cancelled read sets the event once it ends. Only then may its buffers
                    ' be freed.
                    CancelIo(readHandle)
                    WaitForSingleObject(eventObject, ReadTimeout)
                End If
            Finally
                CloseHandle(eventObject.ToInt32)
                Marshal.FreeHGlobal(reportBuffer)
                Marshal.FreeHGlobal(overlappedBuffer)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Sends one whole output report on the write handle, which is not overlapped.
    ''' </summary>
    Public Class OutputReport
        Public Function Write(ByVal reportBuffer() As Byte, ByVal handle As Integer) As Boolean
            Dim numberOfBytesWritten As Integer
            Return WriteFile(handle, reportBuffer, reportBuffer.Length, numberOfBytesWritten, IntPtr.Zero)
        End Function
    End Class

    ''' <summary>
    ''' Reads a feature report through the HID handle. readBuffer(0) holds the report ID.
    ''' </summary>
    Public Class InFeatureReport
        Public Sub Read(ByVal readHandle As Integer, ByVal hidHandle As Integer, ByVal writeHandle As Integer, ByRef myDeviceDetected As Boolean, ByRef readBuffer() As Byte, ByRef success As Boolean)
            success = HidD_GetFeature(hidHandle, readBuffer, readBuffer.Length)
        End Sub
    End Class

    Public Class OutFeatureReport
        Public Function Write(ByVal reportBuffer() As Byte, ByVal handle As Integer) As Boolean
            Return HidD_SetFeature(handle, reportBuffer, reportBuffer.Length)
        End Function
    End Class
#End Region
End Class
