''' <summary>
''' Prints the adapter's version and capabilities, then writes a few EEPROM bytes and reads them
''' back, with each call's status.
''' </summary>
Module Program
    ''' <summary>
    ''' One adapter for the whole run; statusText needs it too, since codeToString is called on the
    ''' instance.
    ''' </summary>
    Private mAdapter As New EV2400()

    Sub Main()
        Dim version As Version = Nothing
        Dim id As EV2400.Id
        Dim commandMask() As Byte = Nothing
        Dim written() As Byte = {&H10, &H20, &H30, &H40}
        Dim read(3) As Byte

        ' Convert.ToString turns a version left as Nothing into text instead of throwing.
        Console.WriteLine("getVersion: " & statusText(mAdapter.getVersion(version)) & ", version " & Convert.ToString(version))
        ' BitConverter.ToString throws on Nothing, so a command mask left unset prints as no
        ' bytes.
        Console.WriteLine("getCapabilities: " & statusText(mAdapter.getCapabilities(id, commandMask)) & ", id " & id.ToString & ", command mask " & BitConverter.ToString(If(commandMask, New Byte() {})))
        Console.WriteLine("eepromWrite: " & statusText(mAdapter.eepromWrite(0, written.Length, written)) & ", " & BitConverter.ToString(written))
        ' Reads back the same four bytes from address 0.
        Console.WriteLine("eepromRead: " & statusText(mAdapter.eepromRead(0, read.Length, read)) & ", " & BitConverter.ToString(read))
    End Sub

    Private Function statusText(ByVal status As UsbTransportStatus) As String
        Dim text As String = Nothing
        ' codeToString hands the name back through its ByRef argument.
        mAdapter.codeToString(status, text)
        Return text
    End Function
End Module
