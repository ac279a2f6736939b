' The board and the main window share globals (FT_Handle, PIN_ORDER, My.Forms), so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PartVectorContainerTests
    ''' <summary>
    ''' Writes the text to a temp file and loads it. The load's Boolean result is ignored.
    ''' </summary>
    Private Shared Function Load(ByVal Text As String) As PartVectorContainer
        Dim FileName As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(FileName, Text)
        Dim Part As New PartVectorContainer
        Part.LoadTestVectorV3(FileName)
        Return Part
    End Function

    <Fact>
    Public Sub LoadsTheSamplePartFile()
        Dim Part As New PartVectorContainer
        Assert.True(Part.LoadTestVectorV3(IO.Path.Combine("data", "DSA6BIT.vec")))

        Assert.Equal("3", Part.Version)
        Assert.Equal("SPI", Part.Protocol)
        ' Each description line keeps its leading space and ends with CRLF.
        Assert.Equal(" Sample 6-bit step attenuator" & vbCrLf & " 0.5 dB steps" & vbCrLf, Part.Description)
        Assert.Equal({"VIO", "SEN", "SCL", "CTS", "SDA"}, Part._Pins)
        Assert.Equal("SDA", Part.PinListPretty(4))
        Assert.Equal(1, Part.NumPatternsParallel)
        Assert.Equal("#PATTx16dB", Part.PatternsParallel(0).PatternName)
        Assert.Equal(New Byte() {&H1, &HB}, Part.PatternsParallel(0).OutBuffer)
        Assert.Equal(2, Part.PatternsParallel(0).PatternSize)
        Assert.Equal(1, Part.NumPatternsSerial)
        Assert.Equal("#ATTx16dB", Part.PatternsSerial(0).PatternName)
        Assert.Equal(New Byte() {&H3, &H8D, &H5}, Part.PatternsSerial(0).OutBuffer)
        Assert.Equal(3, Part.PatternsSerial(0).PatternSize)
    End Sub

    <Fact>
    Public Sub UnknownPinsSetNoBitAndALaterPinOrderRemapsTheColumns()
        ' Each "//#O" line sets the pin order for the patterns that follow it. Each row between
        ' braces is one step.
        Dim Part As PartVectorContainer = Load(
            "//#O VIO, XYZ" & vbLf & "MAIN_PAT #PATTxA" & vbLf & "{" & vbLf & "*11*" & vbLf & "}" & vbLf &
            "//#O SDA, SCL" & vbLf & "MAIN_PAT #PATTxB" & vbLf & "{" & vbLf & "*11*" & vbLf & "}" & vbLf)

        ' XYZ is not a known pin, so the row "*11*" sets only VIO's bit, giving &H1.
        Assert.Equal(New Byte() {&H1}, Part.PatternsParallel(0).OutBuffer)
        ' Under the later order SDA, SCL, the same row sets bits 7 and 2, which is &H84. _Pins
        ' keeps only the last order.
        Assert.Equal(New Byte() {&H84}, Part.PatternsParallel(1).OutBuffer)
        Assert.Equal({"SDA", "SCL"}, Part._Pins)
    End Sub

    <Fact>
    Public Sub APatternWithoutABraceIsCountedWithNoSteps()
        ' With no "{", the row "*1*" is not read as a step. The "#ATT" name places the pattern
        ' among the serial ones.
        Dim Part As PartVectorContainer = Load("//#O VIO" & vbLf & "MAIN_PAT #ATTxEMPTY" & vbLf & "*1*" & vbLf)

        Assert.Equal(1, Part.NumPatternsSerial)
        Assert.Equal("#ATTxEMPTY", Part.PatternsSerial(0).PatternName)
        Assert.Equal(0, Part.PatternsSerial(0).PatternSize)
        ' OutBuffer is Nothing rather than an empty array, so callers must check for it.
        Assert.Null(Part.PatternsSerial(0).OutBuffer)
    End Sub
End Class
