''' <summary>
''' UsbHid keeps one of these, but calls nothing on it.
''' </summary>
Friend Class Debugging
End Class
