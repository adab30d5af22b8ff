''' <summary>
''' State shared by EV2400 and UsbHid.
''' </summary>
Module Globals
    ''' <summary>
    ''' The reply to the last command. UsbHid fills it from the input report without its report ID
    ''' byte, so rxBuffer(0) holds the response opcode.
    ''' </summary>
    Public rxBuffer(64) As Byte
End Module
