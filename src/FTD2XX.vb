''' <summary>
''' FTDI's D2XX driver, FTD2XX.DLL: the calls, constants and state that frmProgrammer uses. The
''' handle is pointer-sized; counts, flags and statuses are 32-bit. On Linux the driver is
''' libftd2xx.so, to which app.config maps FTD2XX.DLL for Mono.
''' </summary>
Module FTD2XX
    Public Const FT_OK As Integer = 0
    Public Const FT_OPEN_BY_DESCRIPTION As Integer = 2
    Public Const FT_BITS_8 As Byte = 8
    Public Const FT_STOP_BITS_1 As Byte = 0
    Public Const FT_PARITY_NONE As Byte = 0

    Public FT_Status As Integer
    Public FT_Handle As IntPtr
    Public FT_RxQ_Bytes As Integer
    Public FT_Serial_Number As String
    Public FT_Description As String

    ' FT_ListDevices: with the flag 0x80000000 the first argument receives the count, with
    ' 0x40000000 it is an index and the string receives that device's serial or description.
    Public Declare Function FT_GetNumberOfDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByRef Count As Integer, ByVal Buffer As String, ByVal Flags As Integer) As Integer
    Public Declare Function FT_GetDeviceString Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByVal Index As Integer, ByVal Buffer As String, ByVal Flags As Integer) As Integer
    Public Declare Function FT_OpenByDescription Lib "FTD2XX.DLL" Alias "FT_OpenEx" (ByVal Description As String, ByVal Flags As Integer, ByRef Handle As IntPtr) As Integer
    Public Declare Function FT_Close Lib "FTD2XX.DLL" (ByVal Handle As IntPtr) As Integer
    Public Declare Function FT_ResetDevice Lib "FTD2XX.DLL" (ByVal Handle As IntPtr) As Integer
    Public Declare Function FT_Purge Lib "FTD2XX.DLL" (ByVal Handle As IntPtr, ByVal Mask As Integer) As Integer
    Public Declare Function FT_SetBaudRate Lib "FTD2XX.DLL" (ByVal Handle As IntPtr, ByVal BaudRate As Integer) As Integer
    Public Declare Function FT_SetDataCharacteristics Lib "FTD2XX.DLL" (ByVal Handle As IntPtr, ByVal WordLength As Byte, ByVal StopBits As Byte, ByVal Parity As Byte) As Integer
    Public Declare Function FT_SetFlowControl Lib "FTD2XX.DLL" (ByVal Handle As IntPtr, ByVal FlowControl As Short, ByVal XonChar As Byte, ByVal XoffChar As Byte) As Integer
    Public Declare Function FT_SetRts Lib "FTD2XX.DLL" (ByVal Handle As IntPtr) As Integer
    Public Declare Function FT_SetDtr Lib "FTD2XX.DLL" (ByVal Handle As IntPtr) As Integer
    Public Declare Function FT_SetBitMode Lib "FTD2XX.DLL" (ByVal Handle As IntPtr, ByVal Mask As Byte, ByVal Mode As Byte) As Integer
    Public Declare Function FT_GetQueueStatus Lib "FTD2XX.DLL" (ByVal Handle As IntPtr, ByRef RxBytes As Integer) As Integer
    Public Declare Function FT_Read_Bytes Lib "FTD2XX.DLL" Alias "FT_Read" (ByVal Handle As IntPtr, ByRef Buffer As Byte, ByVal BytesToRead As Integer, ByRef BytesReturned As Integer) As Integer
    Public Declare Function FT_Write_Bytes Lib "FTD2XX.DLL" Alias "FT_Write" (ByVal Handle As IntPtr, ByRef Buffer As Byte, ByVal BytesToWrite As Integer, ByRef BytesWritten As Integer) As Integer

    Public Sub Sleep(ByVal Milliseconds As Integer)
        Threading.Thread.Sleep(Milliseconds)
    End Sub
End Module
