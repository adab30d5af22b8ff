''' <summary>
''' The kernel32 calls with which UsbHid opens the adapter and Hid exchanges its reports. Handles
''' of files are passed as Integer.
''' </summary>
Friend Module FileIOApiDeclarations
#Region "Constants"
    ''' <summary>
    ''' With this flag, ReadFile returns at once, and the read's end is signalled through the
    ''' OVERLAPPED event that InputReport.Read waits on.
    ''' </summary>
    Public Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    Public Const FILE_SHARE_READ As Integer = &H1
    Public Const FILE_SHARE_WRITE As Integer = &H2
    ''' <summary>
    ''' As a Visual Basic hex literal this is the negative Integer -2147483648, whose bit pattern is
    ''' the flag.
    ''' </summary>
    Public Const GENERIC_READ As Integer = &H80000000
    Public Const GENERIC_WRITE As Integer = &H40000000
    ''' <summary>
    ''' CreateFile is declared to return Integer here, so a failed open comes back as -1.
    ''' </summary>
    Public Const INVALID_HANDLE_VALUE As Integer = -1
    Public Const OPEN_EXISTING As Integer = 3
    ''' <summary>
    ''' InputReport.Read counts the read as done only on this value, so a timeout or any other
    ''' result is a failure.
    ''' </summary>
    Public Const WAIT_OBJECT_0 As Integer = 0
    Public Const WAIT_TIMEOUT As Integer = &H102
#End Region

#Region "Structures"
    ''' <summary>
    ''' The pointer-sized fields keep this layout right on 32-bit and 64-bit. Read copies it into
    ''' unmanaged memory, so it stays in place while the read is pending.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure OVERLAPPED
        Dim Internal As IntPtr
        Dim InternalHigh As IntPtr
        Dim Offset As Integer
        Dim OffsetHigh As Integer
        Dim hEvent As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)> Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Integer
    End Structure
#End Region

#Region "Functions"
    ''' <summary>
    ''' InputReport.Read calls this after a timeout, then waits for the cancelled read to end before
    ''' freeing its buffers.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Function CancelIo(ByVal hFile As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Function CloseHandle(ByVal hObject As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Read passes False and False: auto-reset and initially unsignalled, so only the read's
    ''' completion signals it.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Function CreateEvent(ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, ByVal lpName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    End Function

    ''' <summary>
    ''' lpBuffer and lpOverlapped point at unmanaged memory, which stays in place until an
    ''' overlapped read completes.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Function ReadFile(ByVal hFile As Integer, ByVal lpBuffer As IntPtr, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns WAIT_OBJECT_0 when the event is signalled, and another value once dwMilliseconds
    ''' pass.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Function WaitForSingleObject(ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
    End Function

    ''' <summary>
    ''' OutputReport passes IntPtr.Zero here, so each write finishes before the call returns.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Function WriteFile(ByVal hFile As Integer, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    End Function
#End Region
End Module
