''' <summary>
''' The window that RegisterDeviceNotification names, so that Windows tells UsbHid when a device
''' arrives or is removed.
''' </summary>
Friend Class UsbEventHandler
    Inherits NativeWindow

    Private Const WM_DEVICECHANGE As Integer = &H219
    Private mUsbHid As UsbHid

    Public Sub New(ByVal usbHid As UsbHid)
        mUsbHid = usbHid
        ' Mono throws on a CreateParams without a caption.
        CreateHandle(New CreateParams With {.Caption = ""})
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_DEVICECHANGE Then
            mUsbHid.OnDeviceChange(m)
        End If
        MyBase.WndProc(m)
    End Sub
End Class
