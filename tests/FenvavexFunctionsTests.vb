''' <summary>
''' Checks the bit-text helpers and single-bit setters, then exercises the board functions through a
''' driver that logs each call to a file.
''' </summary>
Public Class BitHelperTests
    <Fact>
    Public Sub ConvertsBetweenBinaryTextAndNumbers()
        Assert.Equal(5, Bin2Dec("101"))
        ' An empty string converts to 0, and 0 converts to "0" rather than "".
        Assert.Equal(0, Bin2Dec(""))
        Assert.Equal("101", IntToBin(5))
        Assert.Equal("0", IntToBin(0))
    End Sub

    <Fact>
    Public Sub SetsAndClearsOneBitByPosition()
        Dim Value As Byte = &HF0
        SetBit(Value, SCL)
        SetBit(Value, SEN)
        ' Starting from &HF0, setting SCL and SEN between them adds bits 1 and 2, which gives
        ' &HF6.
        Assert.Equal(CByte(&HF6), Value)
        ClearBit(Value, 7)
        Assert.Equal(CByte(&H76), Value)
        ' Bit positions past 7 throw instead of being ignored.
        Assert.Throws(Of OverflowException)(Sub() SetBit(Value, 8))
    End Sub
End Class

''' <summary>
''' Drives the FTD2XX.DLL stand-in in stubs/, which the build puts beside DSAEVKSW.exe, and reads
''' what reached the board from its log.
''' </summary>
Public Class BoardTests
    Implements IDisposable

    Private ReadOnly LogFile As String = IO.Path.GetTempFileName()

    Public Sub New()
        ' xUnit builds a new instance for each test, so each test logs to its own temp file.
        Environment.SetEnvironmentVariable("FTD2XX_STUB_LOG", LogFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseFTDI()
        ' Clearing the description lets the next test start with no board attached.
        Environment.SetEnvironmentVariable("FTD2XX_STUB_DESCRIPTION", Nothing)
    End Sub

    Private Function Attach(ByVal Description As String) As String
        Environment.SetEnvironmentVariable("FTD2XX_STUB_DESCRIPTION", Description)
        Return OpenFTDI(Description)
    End Function

    <Fact>
    Public Sub OpensTheAttachedBoardOrReportsWhyNot()
        Assert.Equal("Failure: no USB interface detected with the desired FT_Description." & vbCrLf, OpenFTDI("Fenvavex USB-iSPI/MIPI"))
        ' With no description given, the default open finds the other device and returns its
        ' description followed by CRLF.
        Assert.Equal("FT232R USB UART" & vbCrLf, OpenFTDI())
        Assert.NotEqual(0L, FT_Handle)
        Assert.Equal("", CloseFTDI())
        Assert.Equal(0L, FT_Handle)
        Assert.Equal("Failure: no USB interfaces detected. Device Count = 0." & vbCrLf, Attach("none"))
    End Sub

    <Fact>
    Public Sub WritesAParallelPatternToTheFT232RBoard()
        Attach("FT232R USB UART")
        ' A count of 2 sends only 01 and 0B and skips FF. SetLED(True) then writes 08.
        Assert.Equal(0, OutputVector(New Byte() {&H1, &HB, &HFF}, 2))
        SetLED(True)
        Assert.Equal({"WRITE 01 0B", "WRITE 08"}, IO.File.ReadAllLines(LogFile))
    End Sub

    <Fact>
    Public Sub WritesOneBitModeByteAStepToTheFenvavexBoardWithCTSOnRTS()
        Attach("Fenvavex USB-iSPI/MIPI")
        Assert.Equal(0, OutputVector(New Byte() {&H3, &H8D, &H5}, 3))
        ' On this board each byte becomes one bit-mode call, preceded by an RTS change that
        ' alternates clear, set, clear.
        Assert.Equal({"CLRRTS", "BITMODE F4 00", "SETRTS", "BITMODE F3 00", "CLRRTS", "BITMODE F2 00"}, IO.File.ReadAllLines(LogFile))
    End Sub
End Class
