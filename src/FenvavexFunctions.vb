' Opens, drives and closes an FTDI USB interface through the shared FT_Handle, FT_Status,
' FT_Description and FT_Out_Buffer values. OpenFTDI runs the device search in ftdiOpen on a worker
' thread and abandons it after a timeout. The search lists the devices, reads each one's serial
' number and description, and opens the first whose description matches. It retries every native
' call at 100 ms intervals. OutputVector then picks its output method from the FT_Description
' saved during the open, so a successful OpenFTDI must come first. CloseFTDI releases the handle
' and is also called at the start of every search.
Imports System.Threading

Module FenvavexFunctions
    Public PIN_ORDER As New Dictionary(Of String, Byte)
    Public PIN_NAMES As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Each pin constant is a single bit, so one stream byte can carry all eight lines at once,
    ''' e.g. PIN_RTS Or PIN_RI = &amp;H84.
    ''' </summary>
    Public Const PIN_NONE As Byte = &H0
    Public Const PIN_TX As Byte = &H1
    Public Const PIN_RX As Byte = &H2
    Public Const PIN_RTS As Byte = &H4
    Public Const PIN_CTS As Byte = &H8
    Public Const PIN_DTR As Byte = &H10
    Public Const PIN_DSR As Byte = &H20
    Public Const PIN_DCD As Byte = &H40
    Public Const PIN_RI As Byte = &H80
    ''' <summary>
    ''' These are bit positions for SetBit and ClearBit, not masks; SCL = 1 becomes mask 2.
    ''' </summary>
    Public Const SCL As Integer = 1
    Public Const SDA As Integer = 0
    Public Const SEN As Integer = 2



    Public Sub SetLED(ByVal Level As Boolean)

        If Level = True Then
            ' False drives every line low.
            FT_Out_Buffer(0) = PIN_CTS
            FT_Out_Buffer(1) = PIN_CTS
        ElseIf Level = False Then
            FT_Out_Buffer(0) = 0
            FT_Out_Buffer(1) = 0
        End If

        ' Only one byte is handed to Write_Data_Bytes, so the line state comes from
        ' FT_Out_Buffer(0).
        Write_Data_Bytes(1)
    End Sub


    ''' <summary>
    ''' Returns 0 once the transmit queue has drained and -1 if it is still non-empty after 11 polls
    ''' 50 ms apart (about 550 ms). The Fenvavex branch and any other description return the default
    ''' 0.
    ''' </summary>
    Public Function OutputVector(ByVal BitStream() As Byte, ByVal Size As Integer) As Integer

        If FT_Description = "FT232R USB UART" Then '  SyncBBbitbang Mode
            ' FT_Out_Buffer must hold at least Size bytes, and the whole vector is queued in one
            ' write.
            For i As Integer = 0 To Size - 1
                FT_Out_Buffer(i) = BitStream(i)
            Next i
            Write_Data_Bytes(Size)

            Dim j As Integer
            Dim isOK As Integer
            For j = 0 To 10
                isOK = FT_GetStatus(FT_Handle, FT_RxQ_Bytes, FT_TxQ_Bytes, FT_EventStatus)
                ' Success needs both a zero status and an empty transmit queue, meaning the device
                ' has taken every byte.
                If isOK = 0 And FT_TxQ_Bytes = 0 Then
                    Return 0
                End If
                Sleep(50)

            Next

            Return -1

        ElseIf FT_Description = "Fenvavex USB-iSPI/MIPI" Then

            For i As Integer = 0 To Size - 1
                ' The upper four bits stay set and the lower three are built from the stream; e.g.
                ' stream byte &H84 (RTS and RI) gives &HF0 Or 2 Or 1 = &HF3.
                Dim SeqByte As Byte = &HF0

                If BitStream(i) And PIN_RTS Then SetBit(SeqByte, SCL)
                If BitStream(i) And PIN_RI Then SetBit(SeqByte, SDA)
                If BitStream(i) And PIN_RX Then SetBit(SeqByte, SEN)


                ' The CTS bit of each stream byte is not mapped to a data line but drives the RTS
                ' output through SetGreenLED.
                If BitStream(i) And PIN_CTS Then
                    SetGreenLED(1)
                Else
                    SetGreenLED(0)
                End If
                ' Each stream byte costs one separate bit-mode call, so output is paced by USB
                ' round trips rather than a buffered write.
                Set_USB_Device_Bit_Mode(SeqByte, 0)

            Next
        End If
    End Function


    ''' <summary>
    ''' Weights characters left to right by descending powers of two: for "101", i = 2 reads
    ''' position 1 and adds 4, i = 1 reads "0", and i = 0 adds 1, giving 5. An empty string gives 0,
    ''' a digit other than 1 counts as 0, and a non-digit makes CInt throw.
    ''' </summary>
    Public Function Bin2Dec(ByVal Num As String) As Integer
        Dim i As Integer
        Bin2Dec = 0
        For i = Len(Num) - 1 To 0 Step -1
            Bin2Dec = IIf(CInt(Mid(Num, Len(Num) - i, 1)) = "1", Bin2Dec + 2 ^ i, Bin2Dec)
        Next i
    End Function


    Public Sub ClearBit(ByRef ByteT As Byte, ByVal Bit As Integer)
        Dim Mask As Byte
        ' 2 ^ Bit is a Double narrowed to Byte, so Bit must be 0 to 7; Bit = 8 gives 256, which
        ' overflows.
        Mask = 2 ^ Bit
        ByteT = ByteT And (Not Mask)
    End Sub

    Public Sub SetBit(ByRef ByteT As Byte, ByVal Bit As Integer)
        Dim Mask As Byte
        Mask = 2 ^ Bit
        ByteT = ByteT Or Mask
    End Sub

    ''' <summary>
    ''' Any value other than 1 clears RTS. The status goes to FT_Status and the function itself
    ''' returns 0.
    ''' </summary>
    Function SetGreenLED(ByVal High As Integer) As Integer
        If High = 1 Then
            FT_Status = FT_SetRts(FT_Handle)
        Else
            FT_Status = FT_ClrRts(FT_Handle)
        End If
    End Function

    ''' <summary>
    ''' Divides repeatedly by 2 and prepends each remainder, so 6 gives "110". Because the loop body
    ''' runs once before the test, 0 gives "0". Values beyond Integer range overflow on assignment
    ''' to Quotient.
    ''' </summary>
    Function IntToBin(ByVal IntegerNumber As Long) As String
        Dim DigitHolder As String = ""
        Dim Quotient As Integer

        Quotient = IntegerNumber
        Do
            Dim Remainder As Integer
            Remainder = Quotient Mod 2
            DigitHolder = Remainder & DigitHolder
            Quotient \= 2
        Loop While Quotient <> 0


        IntToBin = DigitHolder
    End Function


    Public Function OpenFTDI(Optional ByVal defaultDescription As String = "FT232R USB UART") As String
        Dim t As System.Threading.Thread
        Dim f As New ftdiOpen


        ' The lambda captures f, so the worker writes its result into the same object this thread
        ' reads after Join.
        Dim OpenOnWorker As ThreadStart = Sub() f.OpenFTDI(defaultDescription)

        t = New System.Threading.Thread(OpenOnWorker)
        t.Start()
        ' Join returns early when the worker finishes; otherwise the thread is still alive after
        ' NAK_TimeOutconst.
        t.Join(NAK_TimeOutconst)

        'If the thread ends early, t.Join   jumps to its next statement
        'If t.Join times out (maxSeconds expires), t.IsAlive returns true
        If t.IsAlive Then
            Try
                t.Abort()   'This fails with error if you can't kill it (thread.sleep has executed and you try to kill thread)
            Catch ex As Exception    '   Use deugger to see this exception
            Finally
                t = Nothing 'Setting object to nothing causes Garbage Collection
                'to collect it earlier than it naturally would be Collected
                OpenFTDI = "Failure: Timeout in open FTDI Device"
            End Try
            ' On timeout the caller gets the failure text instead of f.result.
            Exit Function

        End If

        ' The result is the description plus CRLF on success or text beginning "Failure:" on
        ' error.
        Return f.result
    End Function

    ''' <summary>
    ''' Returns "" both when the close succeeds and when no handle is open. Otherwise it tries up to
    ''' 51 times, 100 ms apart.
    ''' </summary>
    Public Function CloseFTDI() As String
        Dim i As Integer
        Const Delay As Integer = 100
        ' Any non-zero handle counts as open.
        If FT_Handle Then

            For i = 0 To 50
                Try
                    FT_Status = FT_Close(FT_Handle) '  WORKS OK and CLEANS UP FOR GOOD RESTART.
                    If FT_Status = FT_OK Then
                        ' Zeroing the handle makes a later CloseFTDI do nothing.
                        FT_Handle = 0
                        Return ""
                    End If
                    Application.DoEvents()
                    Sleep(Delay)
                Catch ex As Exception
                End Try
            Next i
            ' The handle is dropped even after a failed close, so the next open starts from
            ' nothing.
            FT_Handle = 0
            Return "Failure: Communication error with FTDI FTD2XX.DLL"
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Carries the outcome back from the worker thread in result, since a thread start delegate
    ''' cannot return a value.
    ''' </summary>
    Public Class ftdiOpen

        Public result As String

        Public Sub OpenFTDI(Optional ByVal defaultDescription As String = "FT232R USB UART")
            Dim i As Integer
            Dim NumbDevs As Integer
            Dim FoundPGA As Boolean
            Dim s As String
            Dim A As String
            Const MaxLoops As Integer = 100
            Dim j As Integer
            Const Delay As Integer = 100
            ' Releases any handle from an earlier open before the search starts.
            CloseFTDI()
            For j = 0 To MaxLoops
                Try
                    Const pMaxNumberOfDevices As String = vbNullChar '  MAX number of devices
                    FT_Status = FT_GetNumberOfDevices(NumbDevs, pMaxNumberOfDevices, &H80000000)    '  pV).  Pointer to a variable that receives a value specifying the number of available devices. If this parameter is 0, the number of available devices is returned in the variable pointed to by the lpdwNumDevs parameter.
                    ' On pass MaxLoops - 1 the search ends with a failure message, after roughly
                    ' ten seconds of 100 ms waits.
                    If j = MaxLoops - 1 Then
                        Me.result = "Failure: no USB interfaces detected. Device Count = 0." & vbCrLf
                        Exit Sub
                    End If

                    If FT_Status <> FT_OK Then
                        Application.DoEvents()

                        Sleep(Delay)
                        Continue For


                    End If
                    If NumbDevs = 0 Then
                        Application.DoEvents()

                        Sleep(Delay)
                        Continue For
                    End If

                Catch ex As Exception
                    Continue For
                End Try

                ' Reached only when the count call succeeded and found at least one device.
                Exit For
            Next j


            FoundPGA = False   '   We must loop through all interfaces looking for Fenvavex
            ' Devices are scanned by index, stopping after the first whose description equals
            ' defaultDescription.
            For i = 0 To NumbDevs - 1
                If FoundPGA Then Exit For
                ' The Space buffers are filled by the native call with null-terminated strings.
                A = Space(16)
                s = Space(64)
                'get device strings and verify one of them is the Dev Board or PGA
                For j = 0 To MaxLoops
                    Try
                        A = Space(16)
                        FT_Status = FT_GetDeviceString(i, A, &H40000001) '   pA - A pointer to a buffer that receives the Device String descriptor. This is a Null terminated string.
                        If j = MaxLoops - 1 Then
                            Me.result = "Failure: Error reading device serial number. Error Code = " & FT_Status.ToString & vbCrLf  ' return sting error number
                            Exit Sub
                        End If
                        If FT_Status <> FT_OK Then

                            Application.DoEvents()

                            Sleep(Delay)
                            Continue For

                        End If
                        ' If the buffer holds no null, InStr returns 0 and Left is given -1, which
                        ' throws, so the Catch retries the read.
                        FT_Serial_Number = Left(A, InStr(1, A, Chr(0)) - 1)

                        s = Space(64)
                        '  BBDevice Descrptors
                        FT_Status = FT_GetDeviceString(i, s, &H40000002)
                        If j = MaxLoops - 1 Then
                            Me.result = "Failure: Error reading device description. Error Code = " & FT_Status.ToString & vbCrLf  ' return sting error number
                            Exit Sub
                        End If
                        If FT_Status <> FT_OK Then

                            Application.DoEvents()

                            Sleep(Delay)
                            Continue For

                        End If
                        FT_Description = Left(s, InStr(1, s, Chr(0)) - 1)
                        ' A run of five spaces is treated as a description not yet filled in, so
                        ' it is read again.
                        If FT_Description.Contains("     ") Then
                            Application.DoEvents()
                            Sleep(Delay)
                            Continue For
                        End If
                        If FT_Description = defaultDescription Then
                            FoundPGA = True
                            Exit For
                        Else
                            FoundPGA = False
                        End If


                    Catch ex As Exception
                        Continue For
                    End Try
                    ' A non-matching description also leaves the retry loop here, moving on to the
                    ' next device.
                    Exit For
                Next j


                ' FT_Description still holds the string just read, so only the matching device is
                ' opened.
                If FT_Description = defaultDescription Then
                    For j = 0 To MaxLoops
                        Try
                            FT_Status = FT_OpenByDescription(FT_Description, 2, FT_Handle)
                            If FT_Status <> FT_OK Then
                                If j = MaxLoops - 1 Then
                                    Me.result = "Failure: Error opening USB interface by description. Error Code = " & FT_Status.ToString & vbCrLf  ' return sting error number
                                    Exit Sub
                                End If
                                Application.DoEvents()
                                Sleep(Delay)
                                Continue For
                            End If
                        Catch ex As Exception
                            Continue For
                        End Try
                        Exit For
                    Next j


                    For j = 0 To MaxLoops
                        Try
                            FT_Status = FT_Purge(FT_Handle, &H3) '   BBPurge the Write and read buffers.
                            If FT_Status <> FT_OK Then
                                If j = MaxLoops - 1 Then
                                    Me.result = "Failure: Error opening USB interface by description. Error Code = " & FT_Status.ToString & vbCrLf  ' return sting error number
                                    ' A purge failure closes the handle just opened, so no
                                    ' half-opened device is left behind.
                                    CloseFTDI()
                                    Exit Sub
                                End If
                                Application.DoEvents()
                                Sleep(Delay)
                                Continue For
                            End If
                        Catch ex As Exception
                            Continue For
                        End Try
                        Exit For
                    Next j
                    ' Success carries no "Failure:" prefix, which is how callers tell the outcomes
                    ' apart.
                    Me.result = FT_Description & vbCrLf
                    Exit Sub

                End If
            Next i

            ' Reached when no listed device had the wanted description.
            Me.result = "Failure: no USB interface detected with the desired FT_Description." & vbCrLf
        End Sub
    End Class

End Module
