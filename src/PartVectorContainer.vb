''' <summary>
''' Loads a test-vector text file into memory: lines starting with "//#" set the version, protocol,
''' description and two pin-name lists, and each MAIN_PAT block becomes a TestVectors entry in
''' either the parallel list or the serial list. The pin order line is handed to parseBitOrder,
''' which rebuilds the shared PIN_NAMES and PIN_ORDER tables that map each column to a pin mask.
''' GetOutBuffer then uses PIN_ORDER to turn each step's row of characters into one byte. Read-only
''' indexed properties expose the loaded arrays and counts.
''' </summary>
Class PartVectorContainer
    Private _Description As String
    Private _NumPatternsSerial As Integer
    Private _NumPatternsParallel As Integer
    Private _PartName As String
    Public SortedCapacitanceList() As Integer

    ''' <summary>
    ''' Trimmed names from the most recent "//#O" line, one per pattern column.
    ''' </summary>
    Public _Pins() As String
    ''' <summary>
    ''' Trimmed display names from the most recent "//#P" line, kept apart from the column mapping.
    ''' </summary>
    Public _PinsPretty() As String
    Private _Version As String
    Private _Protocol As String
    Public _TestIndexList() As Integer

    ''' <summary>
    ''' Default property, so container(i) returns _TestIndexList(i); an index outside the array
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property TestPatterns(Index As Integer) As Integer
        Get
            Return _TestIndexList(Index)
        End Get
    End Property

    Public ReadOnly Property PinList(Index As Integer) As String
        Get
            Return _Pins(Index)
        End Get
    End Property
    Public ReadOnly Property PinListPretty(Index As Integer) As String
        Get
            Return _PinsPretty(Index)
        End Get
    End Property


    Private _PatternsSerial() As TestVectors
    Public ReadOnly Property PatternsParallel(Index As Integer) As TestVectors
        Get
            Return _PatternsParallel(Index)
        End Get
    End Property

    Private _PatternsParallel() As TestVectors
    Public ReadOnly Property PatternsSerial(Index As Integer) As TestVectors
        Get
            Return _PatternsSerial(Index)
        End Get
    End Property
    Public ReadOnly Property Protocol() As String
        Get
            Return _Protocol
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Return _Version
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property
    ''' <summary>
    ''' These counts are the number of finished blocks. The arrays are grown one slot ahead, so
    ''' their length can be one more than the count.
    ''' </summary>
    Public ReadOnly Property NumPatternsParallel() As Integer
        Get
            Return _NumPatternsParallel
        End Get
    End Property
    Public ReadOnly Property NumPatternsSerial() As Integer
        Get
            Return _NumPatternsSerial
        End Get
    End Property
    ''' <summary>
    ''' Reads the file line by line. A "//#O" pin order line must come before any pattern, because
    ''' GetOutBuffer reads PIN_ORDER while each step is parsed. Any exception shows a message and
    ''' stops reading. Returns True once the whole file is read; the file is closed either way.
    ''' </summary>
    Public Function LoadTestVectorV3(FileName As String) As Boolean
        Dim strLine As String
        Dim strPattern As String
        Dim sSplit() As String
        Dim FirstChar As Integer
        Dim LastChar As Integer

        Dim IOFileStream As IO.TextReader = Nothing

        Try

            IOFileStream = New IO.StreamReader(FileName)

            Do While (True)
                strLine = IOFileStream.ReadLine
                If strLine Is Nothing Then Exit Do

                'PROCESS CONTRAINER FILE HEADERS
                If Left(strLine, 4) = "//#V" Then
                    _Version = Right(strLine, Len(strLine) - 4)
                End If
                If Left(strLine, 4) = "//#C" Then    'Protocol
                    ' Drops five characters, the tag and one separator, so "//#C X" gives "X".
                    _Protocol = Right(strLine, Len(strLine) - 5)
                End If
                If Left(strLine, 4) = "//#D" Then    'Description
                    ' Each "//#D" line is appended with a CRLF, so several lines build a
                    ' multi-line description; the text is not reset between loads.
                    _Description = _Description & Right(strLine, Len(strLine) - 4) & vbCrLf
                End If
                If Left(strLine, 4) = "//#O" Then    'Pin Order List
                    ' Splits on exactly comma-space, so "A, B,C" gives "A" and "B,C".
                    sSplit = Split(Right(strLine, Len(strLine) - 4), ", ")
                    ' Resizes the array to the new name count, so a later, shorter line drops the
                    ' extra entries.
                    ReDim Preserve _Pins(UBound(sSplit))
                    For FirstChar = 0 To UBound(sSplit)
                        _Pins(FirstChar) = sSplit(FirstChar).Trim
                    Next

                    ' Passes the whole line, because parseBitOrder strips the tag itself; its
                    ' True/False result is not checked.
                    parseBitOrder(strLine)

                End If
                If Left(strLine, 4) = "//#P" Then    'Pin Order List - Pretty (for spreadsheet)
                    sSplit = Split(Right(strLine, Len(strLine) - 4), ", ")
                    ReDim Preserve _PinsPretty(UBound(sSplit))
                    For FirstChar = 0 To UBound(sSplit)
                        _PinsPretty(FirstChar) = sSplit(FirstChar).Trim
                    Next
                End If
                'END CONTAINER HEADERS

                'PROCESS PATTERNS
                If Left(strLine, 15) = "MAIN_PAT #PATTx" Then   'TEST VECTOR PART MODERN

                    ' sSplit(1) is the second space-separated word, which is the pattern name. A
                    ' header with no space throws, and the Catch block ends the load.
                    sSplit = Split(strLine, " ")

                    ' Growing the array to count+1 leaves index count free. The new element starts
                    ' with no buffer and a PatternSize of 0.
                    ReDim Preserve _PatternsParallel(NumPatternsParallel + 1)

                    _PatternsParallel(NumPatternsParallel).PatternName = sSplit(1).Trim

                    ' The line after the header must contain "{" for any steps to be read;
                    ' otherwise the block is still counted, with no steps.
                    strLine = IOFileStream.ReadLine


                    If InStr(strLine, "{") > 0 Then
                        Do
                            strLine = IOFileStream.ReadLine
                            ' Any line containing "}" ends the block, even if it also holds step
                            ' data.
                            If InStr(strLine, "}") > 0 Then Exit Do

                            FirstChar = InStr(strLine, "*")
                            LastChar = InStrRev(strLine, "*")
                            ' Keeps the text from the first "*" to the last, both included, so "
                            ' *0110* ;" becomes "*0110*".
                            strPattern = Mid(strLine, FirstChar, (LastChar - FirstChar) + 1)

                            ' Growing to index PatternSize adds room for exactly one more byte;
                            ' the increment below then keeps PatternSize equal to the number of
                            ' bytes stored.
                            ReDim Preserve _PatternsParallel(NumPatternsParallel).OutBuffer(_PatternsParallel(NumPatternsParallel).PatternSize)
                            _PatternsParallel(NumPatternsParallel).OutBuffer(_PatternsParallel(NumPatternsParallel).PatternSize) = GetOutBuffer(strPattern)
                            _PatternsParallel(NumPatternsParallel).PatternSize = _PatternsParallel(NumPatternsParallel).PatternSize + 1

                        Loop

                    End If
                    _NumPatternsParallel = _NumPatternsParallel + 1

                ElseIf Left(strLine, 14) = "MAIN_PAT #ATTx" Then

                    sSplit = Split(strLine, " ")
                    ReDim Preserve _PatternsSerial(NumPatternsSerial + 1)
                    _PatternsSerial(NumPatternsSerial).PatternName = sSplit(1).Trim
                    strLine = IOFileStream.ReadLine

                    If InStr(strLine, "{") > 0 Then
                        Do
                            strLine = IOFileStream.ReadLine
                            If InStr(strLine, "}") > 0 Then Exit Do
                            FirstChar = InStr(strLine, "*")
                            LastChar = InStrRev(strLine, "*")
                            strPattern = Mid(strLine, FirstChar, (LastChar - FirstChar) + 1)

                            ReDim Preserve _PatternsSerial(NumPatternsSerial).OutBuffer(_PatternsSerial(NumPatternsSerial).PatternSize)
                            _PatternsSerial(NumPatternsSerial).OutBuffer(_PatternsSerial(NumPatternsSerial).PatternSize) = GetOutBuffer(strPattern)
                            _PatternsSerial(NumPatternsSerial).PatternSize = _PatternsSerial(NumPatternsSerial).PatternSize + 1
                        Loop

                    End If
                    _NumPatternsSerial = _NumPatternsSerial + 1
                End If
                'END PROCESS PATTERNS
            Loop

            ' Reached only when ReadLine returns Nothing; an exception skips it, so the function
            ' returns its default of False.
            LoadTestVectorV3 = True

        Catch ex As Exception
            MsgBox("Unable to process Test Vector file. Possibly malformed or wrong file version.")
        Finally
            If IOFileStream IsNot Nothing Then IOFileStream.Close()
        End Try

    End Function
    ''' <summary>
    ''' One block: OutBuffer holds one byte per step, and PatternSize is how many of those bytes are
    ''' filled.
    ''' </summary>
    Public Structure TestVectors

        Public OutBuffer() As Byte
        Public PatternName As String
        Public PatternSize As Integer
    End Structure
    Private Function GetOutBuffer(HorizontalPattern As String) As Byte
        Dim sMaskedDataByPin As String
        Dim LastChar As Integer
        Dim FirstChar As Integer
        Dim i As Integer
        Dim keyName As String

        FirstChar = InStr(HorizontalPattern, "*")
        LastChar = InStrRev(HorizontalPattern, "*")
        ' Strips the outer asterisks: "*0110*" becomes "0110".
        sMaskedDataByPin = Mid(HorizontalPattern, FirstChar + 1, LastChar - FirstChar - 1)

        GetOutBuffer = 0
        ' Example: for "0110", positions 2 and 3 are "1", so the masks for COL1 and COL2 are ORed
        ' together. Characters other than "1", and columns with no PIN_ORDER entry, add nothing.
        For i = 1 To Len(sMaskedDataByPin)

            If Mid(sMaskedDataByPin, i, 1) = "1" Then
                ' Mid positions start at 1, but column keys start at 0, hence i - 1.
                keyName = "COL" + (i - 1).ToString
                If PIN_ORDER.ContainsKey(keyName) Then
                    GetOutBuffer = GetOutBuffer Or PIN_ORDER.Item(keyName)
                End If
            End If
        Next


    End Function
    Private Function parseBitOrder(bitOrder As String) As Boolean

        Dim bitOrderList() As String
        Dim index As Integer = -1
        Dim key As String

        ' For "//#OVIO, SEN, XYZ", this gives "VIO", "SEN" and "XYZ", which become COL0, COL1 and
        ' COL2.
        bitOrderList = Split(Right(bitOrder, Len(bitOrder) - 4), ", ")

        ' Both tables are cleared first, so they describe only this line. An exception partway
        ' through leaves only the entries added before it.
        PIN_NAMES.Clear()
        PIN_ORDER.Clear()

        Try

            For Each pin As String In bitOrderList

                ' Upper-casing lets "sen2" match "SEN2". An unrecognised pin is stored in
                ' PIN_NAMES under its upper-cased form.
                pin = pin.ToUpper.Trim
                index = index + 1
                key = "COL" + index.ToString

                Select Case pin
                    Case "VIO"
                        ' PIN_NAMES maps a pin name to its column index, while PIN_ORDER maps the
                        ' column key to a mask.
                        PIN_NAMES.Add("PIN_TX", index)
                        PIN_ORDER.Add(key, PIN_TX)
                    Case "SEN"
                        PIN_NAMES.Add("PIN_RX", index)
                        PIN_ORDER.Add(key, PIN_RX)
                    Case "SCL"
                        PIN_NAMES.Add("PIN_RTS", index)
                        PIN_ORDER.Add(key, PIN_RTS)
                    Case "CTS"
                        PIN_NAMES.Add("PIN_CTS", index)
                        PIN_ORDER.Add(key, PIN_CTS)
                    Case "SEN2"
                        PIN_NAMES.Add("PIN_DTR", index)
                        PIN_ORDER.Add(key, PIN_DTR)
                    Case "SEN3"
                        PIN_NAMES.Add("PIN_DSR", index)
                        PIN_ORDER.Add(key, PIN_DSR)
                    Case "DCD"
                        PIN_NAMES.Add("PIN_DCD", index)
                        PIN_ORDER.Add(key, PIN_DCD)
                    Case "SDA"
                        PIN_NAMES.Add("PIN_RI", index)
                        PIN_ORDER.Add(key, PIN_RI)
                    ' Unrecognised pins get mask PIN_NONE, so a "1" in their column sets no bit.
                    Case Else
                        PIN_NAMES.Add(pin, index)
                        PIN_ORDER.Add(key, PIN_NONE)
                End Select
            Next pin

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
