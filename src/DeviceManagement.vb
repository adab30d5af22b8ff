''' <summary>
''' Finds the paths of the present HID interfaces, and asks for and reads the device change
''' messages about them.
''' </summary>
Friend Class DeviceManagement
#Region "API declarations"
    Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
    Private Const DEVICE_NOTIFY_WINDOW_HANDLE As Integer = 0
    Private Const DIGCF_PRESENT As Integer = &H2
    Private Const DIGCF_DEVICEINTERFACE As Integer = &H10

    <StructLayout(LayoutKind.Sequential)> Private Structure DEV_BROADCAST_DEVICEINTERFACE
        Dim dbcc_size As Integer
        Dim dbcc_devicetype As Integer
        Dim dbcc_reserved As Integer
        Dim dbcc_classguid As Guid
        ''' <summary>
        ''' The first character of the path, which goes on past the end of the structure.
        ''' </summary>
        Dim dbcc_name As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)> Private Structure SP_DEVICE_INTERFACE_DATA
        Dim cbSize As Integer
        Dim InterfaceClassGuid As Guid
        Dim Flags As Integer
        Dim Reserved As IntPtr
    End Structure

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Integer) As IntPtr
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Private Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Boolean
    End Function

    <DllImport("setupapi.dll", SetLastError:=True)>
    Private Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Integer, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Integer) As IntPtr
    End Function

    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Integer, ByRef RequiredSize As Integer, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function
#End Region

    ''' <summary>
    ''' Fills devicePathName with the path of each present interface of the class, and says
    ''' whether there was any.
    ''' </summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As Guid, ByVal devicePathName() As String) As Boolean
        Dim deviceFound As Boolean = False
        Dim memberIndex As Integer = 0
        Dim bufferSize As Integer
        Dim detailDataBuffer As IntPtr
        Dim myDeviceInterfaceData As New SP_DEVICE_INTERFACE_DATA
        Dim deviceInfoSet As IntPtr = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)

        myDeviceInterfaceData.cbSize = Marshal.SizeOf(myDeviceInterfaceData)
        Try
            Do While memberIndex <= UBound(devicePathName) AndAlso SetupDiEnumDeviceInterfaces(deviceInfoSet, IntPtr.Zero, myGuid, memberIndex, myDeviceInterfaceData)
                ' The first call only gives the size of the detail data.
                SetupDiGetDeviceInterfaceDetail(deviceInfoSet, myDeviceInterfaceData, IntPtr.Zero, 0, bufferSize, IntPtr.Zero)
                detailDataBuffer = Marshal.AllocHGlobal(bufferSize)
                Try
                    ' cbSize is the size of the fixed part, which is 8 on 64-bit Windows and the
                    ' 4-byte size and one character elsewhere. The path follows it at offset 4.
                    Marshal.WriteInt32(detailDataBuffer, If(IntPtr.Size = 8, 8, 4 + Marshal.SystemDefaultCharSize))
                    If SetupDiGetDeviceInterfaceDetail(deviceInfoSet, myDeviceInterfaceData, detailDataBuffer, bufferSize, bufferSize, IntPtr.Zero) Then
                        devicePathName(memberIndex) = Marshal.PtrToStringAuto(IntPtr.Add(detailDataBuffer, 4))
                        deviceFound = True
                    End If
                Finally
                    Marshal.FreeHGlobal(detailDataBuffer)
                End Try
                memberIndex += 1
            Loop
        Finally
            SetupDiDestroyDeviceInfoList(deviceInfoSet)
        End Try
        Return deviceFound
    End Function

    ''' <summary>
    ''' Asks for WM_DEVICECHANGE messages about the interfaces of classGuid to go to formHandle.
    ''' </summary>
    Public Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, ByVal classGuid As Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        Dim devBroadcastDeviceInterface As New DEV_BROADCAST_DEVICEINTERFACE
        Dim size As Integer = Marshal.SizeOf(devBroadcastDeviceInterface)
        Dim devBroadcastDeviceInterfaceBuffer As IntPtr = Marshal.AllocHGlobal(size)
        Try
            devBroadcastDeviceInterface.dbcc_size = size
            devBroadcastDeviceInterface.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
            devBroadcastDeviceInterface.dbcc_classguid = classGuid
            Marshal.StructureToPtr(devBroadcastDeviceInterface, devBroadcastDeviceInterfaceBuffer, False)
            deviceNotificationHandle = RegisterDeviceNotification(formHandle, devBroadcastDeviceInterfaceBuffer, DEVICE_NOTIFY_WINDOW_HANDLE)
            Return deviceNotificationHandle <> IntPtr.Zero
        Finally
            Marshal.FreeHGlobal(devBroadcastDeviceInterfaceBuffer)
        End Try
    End Function

    ''' <summary>
    ''' True when m.LParam holds a DEV_BROADCAST_DEVICEINTERFACE whose path is devicePathName,
    ''' compared without regard to case.
    ''' </summary>
    Public Function DeviceNameMatch(ByVal m As Message, ByVal devicePathName As String) As Boolean
        ' Every broadcast starts with its size and device type, and only an interface has a path.
        If Marshal.ReadInt32(m.LParam, 4) <> DBT_DEVTYP_DEVICEINTERFACE Then
            Return False
        End If
        Dim deviceNameOffset As Integer = Marshal.OffsetOf(GetType(DEV_BROADCAST_DEVICEINTERFACE), "dbcc_name").ToInt32
        Return String.Compare(Marshal.PtrToStringAuto(IntPtr.Add(m.LParam, deviceNameOffset)), devicePathName, True) = 0
    End Function
End Class
