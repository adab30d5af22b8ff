''' <summary>
''' The hid.dll calls with which UsbHid and Hid identify the adapter and size its reports.
''' </summary>
Friend Module HidApiDeclarations
#Region "Structures"
    ''' <summary>
    ''' The IDs are signed 16-bit values, so an ID of &amp;H8000 or above reads as negative;
    ''' &amp;H8000 shows as -32768.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure HIDD_ATTRIBUTES
        Dim Size As Integer
        Dim VendorID As Short
        Dim ProductID As Short
        Dim VersionNumber As Short
    End Structure

    ''' <summary>
    ''' Five named Shorts plus the 27 in Reserved make 32 Shorts, 64 bytes, so the marshalled size
    ''' matches the native structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure HIDP_CAPS
        ''' <summary>
        ''' Usage comes before UsagePage in the native order, and sequential layout depends on that
        ''' order.
        ''' </summary>
        Dim Usage As Short
        Dim UsagePage As Short
        ''' <summary>
        ''' HID report lengths count the report ID byte as well as the data.
        ''' </summary>
        Dim InputReportByteLength As Short
        Dim OutputReportByteLength As Short
        Dim FeatureReportByteLength As Short
        ''' <summary>
        ''' The 17 reserved values and the 10 link collection, button, value and data index
        ''' counts, which nothing here reads.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=27)> Dim Reserved() As Short
    End Structure
#End Region

#Region "Functions"
    <DllImport("hid.dll", SetLastError:=True)>
    Public Function HidD_FlushQueue(ByVal HidDeviceObject As Integer) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Function HidD_FreePreparsedData(ByVal PreparsedData As IntPtr) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Function HidD_GetAttributes(ByVal HidDeviceObject As Integer, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
    End Function

    ''' <summary>
    ''' The first byte of lpReportBuffer carries the report ID, and ReportBufferLength should cover
    ''' it.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)>
    Public Function HidD_GetFeature(ByVal HidDeviceObject As Integer, ByVal lpReportBuffer() As Byte, ByVal ReportBufferLength As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Gives the HID interface class GUID through its ByRef argument, the kind of class that
    ''' DeviceManagement enumerates and registers for.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)>
    Public Sub HidD_GetHidGuid(ByRef HidGuid As Guid)
    End Sub

    ''' <summary>
    ''' The buffer this returns must be released with HidD_FreePreparsedData, as
    ''' GetDeviceCapabilities does after HidP_GetCaps.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)>
    Public Function HidD_GetPreparsedData(ByVal HidDeviceObject As Integer, ByRef PreparsedData As IntPtr) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Function HidD_SetFeature(ByVal HidDeviceObject As Integer, ByVal lpReportBuffer() As Byte, ByVal ReportBufferLength As Integer) As Boolean
    End Function

    <DllImport("hid.dll", SetLastError:=True)>
    Public Function HidD_SetNumInputBuffers(ByVal HidDeviceObject As Integer, ByVal NumberBuffers As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Returns a status code, not a Boolean.
    ''' </summary>
    <DllImport("hid.dll", SetLastError:=True)>
    Public Function HidP_GetCaps(ByVal PreparsedData As IntPtr, ByRef Capabilities As HIDP_CAPS) As Integer
    End Function
#End Region
End Module
