''' <summary>
''' FTDI's D2XX driver, FTD2XX.DLL, and the globals that FenvavexFunctions shares. FT_Handle is a
''' Long, the width of the driver's handle on a 64-bit process.
''' </summary>
Module FTD2XX
    Public Const FT_OK As Integer = 0
    ''' <summary>
    ''' Milliseconds OpenFTDI waits for its worker, longer than the worker's own 10 s device search.
    ''' </summary>
    Public Const NAK_TimeOutconst As Integer = 15000

    Public FT_Handle As Long
    Public FT_Status As Integer
    Public FT_Out_Buffer(65535) As Byte
    Public FT_Description As String
    Public FT_Serial_Number As String
    Public FT_RxQ_Bytes As Integer
    Public FT_TxQ_Bytes As Integer
    Public FT_EventStatus As Integer

    Public Declare Function FT_GetNumberOfDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByRef NumDevs As Integer, ByVal Arg2 As String, ByVal Flags As Integer) As Integer
    Public Declare Function FT_GetDeviceString Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByVal Index As Integer, ByVal Buffer As String, ByVal Flags As Integer) As Integer
    Public Declare Function FT_OpenByDescription Lib "FTD2XX.DLL" Alias "FT_OpenEx" (ByVal Description As String, ByVal Flags As Integer, ByRef Handle As Long) As Integer
    Public Declare Function FT_Close Lib "FTD2XX.DLL" (ByVal Handle As Long) As Integer
    Public Declare Function FT_Purge Lib "FTD2XX.DLL" (ByVal Handle As Long, ByVal Mask As Integer) As Integer
    Public Declare Function FT_GetStatus Lib "FTD2XX.DLL" (ByVal Handle As Long, ByRef RxBytes As Integer, ByRef TxBytes As Integer, ByRef EventStatus As Integer) As Integer
    Public Declare Function FT_SetRts Lib "FTD2XX.DLL" (ByVal Handle As Long) As Integer
    Public Declare Function FT_ClrRts Lib "FTD2XX.DLL" (ByVal Handle As Long) As Integer
    Public Declare Function FT_Write Lib "FTD2XX.DLL" (ByVal Handle As Long, ByVal Buffer() As Byte, ByVal Count As Integer, ByRef Written As Integer) As Integer
    Public Declare Function FT_SetBitMode Lib "FTD2XX.DLL" (ByVal Handle As Long, ByVal Mask As Byte, ByVal Mode As Byte) As Integer

    ''' <summary>
    ''' Writes the first Count bytes of FT_Out_Buffer and returns the driver status.
    ''' </summary>
    Public Function Write_Data_Bytes(ByVal Count As Integer) As Integer
        Dim Written As Integer
        FT_Status = FT_Write(FT_Handle, FT_Out_Buffer, Count, Written)
        Return FT_Status
    End Function

    Public Function Set_USB_Device_Bit_Mode(ByVal Mask As Byte, ByVal Mode As Byte) As Integer
        FT_Status = FT_SetBitMode(FT_Handle, Mask, Mode)
        Return FT_Status
    End Function

    Public Sub Sleep(ByVal Milliseconds As Integer)
        System.Threading.Thread.Sleep(Milliseconds)
    End Sub
End Module
