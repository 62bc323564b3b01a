''' <summary>
''' Request frames, the RTU reply parser, the parameter file reader, the Modbus TCP header, the
''' write checksum and the device string encoding.
''' </summary>
Public Class ModBusHandleTests

    ''' <summary>
    ''' Feeds the frame to the parser one byte at a time and keeps each byte's return value, so the
    ''' result array shows which byte made the parser report a complete frame (1).
    ''' </summary>
    Private Shared Function Feed(ByVal parser As ModBusHandle, ByVal frame() As Byte, ByVal buf() As Byte) As Byte()
        Dim results(frame.Length - 1) As Byte
        For i As Integer = 0 To frame.Length - 1
            results(i) = parser.ModBusReceiveDataHandle(frame(i), buf, 1)
        Next
        Return results
    End Function

    <Fact>
    Public Sub RequestFramesCarryTheRtuCrcLowByteFirst()
        Dim parser As New ModBusHandle
        Dim tx(256) As Byte

        ' A read of one register at address 0 for unit 1 takes 8 bytes: unit, function 3, start
        ' and count high byte first, then two CRC bytes; the returned value is that length.
        Assert.Equal(8, CInt(parser.MBReadHoldingRegister(1, 0, 1, tx)))
        Assert.Equal(New Byte() {1, 3, 0, 0, 0, 1, &H84, &HA}, tx.Take(8).ToArray())

        ' 300 is &H012C, so the register value goes out high byte first as 1, &H2C, while the two
        ' CRC bytes that close the frame go out low byte first.
        Assert.Equal(8, CInt(parser.MBWriteSingleRegister(1, 5, 300, tx)))
        Assert.Equal(New Byte() {1, 6, 0, 5, 1, &H2C, &H99, &H86}, tx.Take(8).ToArray())

        ' The frame carries 1 and 2 but not 9, so the last argument 1 makes the values start at
        ' index 1. The length is 13: 7 header bytes (byte count 4 = 2 registers × 2), 4 data bytes
        ' and 2 CRC bytes.
        Dim words() As UInt16 = {9, 1, 2}
        Assert.Equal(13, CInt(parser.MBWriteMultipleRegister(1, 0, 2, tx, words, 1)))
        Assert.Equal(New Byte() {1, &H10, 0, 0, 0, 2, 4, 0, 1, 0, 2, &H23, &HAE}, tx.Take(13).ToArray())
    End Sub

    <Fact>
    Public Sub ReplyParserTakesAGoodReadRejectsABadCrcAndKeepsTheExceptionCode()
        ' The parser reads the shared ConnectionDataPack, so each test sets a fresh one first.
        ConnectionDataPack = New ConnectionParameters(True)
        Dim parser As New ModBusHandle
        Dim buf(256) As Byte

        ' Every byte before the last returns 0. The byte count and both data bytes are then found
        ' at buf(5), buf(6) and buf(7).
        Dim results() As Byte = Feed(parser, New Byte() {1, 3, 2, &H12, &H34, &HB5, &H33}, buf)
        Assert.Equal(New Byte() {0, 0, 0, 0, 0, 0, 1}, results)
        Assert.Equal(2, CInt(buf(5)))
        Assert.Equal(&H12, CInt(buf(6)))
        Assert.Equal(&H34, CInt(buf(7)))

        ' This is the same reply with its last CRC byte changed. On the same parser no byte
        ' reports a complete frame.
        results = Feed(parser, New Byte() {1, 3, 2, &H12, &H34, &HB5, &H34}, buf)
        Assert.DoesNotContain(CByte(1), results)

        ' An exception reply is only five bytes long, so it completes at index 4. The parser keeps
        ' the function byte with its high bit set (&H83) and the exception code 2.
        results = Feed(parser, New Byte() {1, &H83, 2, &HC0, &HF1}, buf)
        Assert.Equal(1, CInt(results(4)))
        Assert.Equal(&H83, CInt(parser.MBFuncErrValue))
        Assert.Equal(2, CInt(parser.MBFuncErrCode))
    End Sub

    <Fact>
    Public Sub A43ReplyCountingUnderTwoBytesIsDroppedAndTheNextFrameRead()
        ConnectionDataPack = New ConnectionParameters(True)
        ConnectionDataPack.ConnectionType = ConnectionTypes.USB
        ' Over USB the reply is checked against this requested length. The first &H43 frame counts
        ' only 1 byte and must be dropped, while the second counts 4.
        GlobalModbusRequestedLength = 2
        Dim frames() As Byte = {1, &H43, 1, 0, 0, 1, &H43, 4, &H12, &H34, &HAB, &HCD, &HE, &HE0}

        ' Both receive variants are run over the same two frames: the one given two extra zero
        ' arguments, and the serial one.
        For Each preloadsAddress As Boolean In {False, True}
            Dim parser As New ModBusHandle
            Dim buf(256) As Byte
            Dim result As Byte
            For Each frameByte As Byte In frames
                result = If(preloadsAddress, parser.ModBusReceiveDataHandleDaltero(frameByte, buf, 1, 0, 0), parser.ModBusReceiveDataHandleSerDaltero(frameByte, buf, 1))
            Next
            ' result holds only the return of the last byte, so this shows that the second frame
            ' completed after the first was dropped.
            Assert.Equal(1, CInt(result))
            Assert.Equal(&H12, CInt(buf(6)))
        Next
    End Sub

    <Fact>
    Public Sub OverUsbAReadReplyOfAnotherLengthThanRequestedIsRejected()
        ConnectionDataPack = New ConnectionParameters(True)
        ConnectionDataPack.ConnectionType = ConnectionTypes.USB
        GlobalModbusRequestedLength = 4
        Dim buf(256) As Byte

        ' The reply counts 2 bytes but 4 were requested, so no byte completes it. With 2
        ' requested, the seventh byte (index 6) returns 1.
        Assert.DoesNotContain(CByte(1), Feed(New ModBusHandle, New Byte() {1, 3, 2, &H12, &H34, &HB5, &H33}, buf))
        GlobalModbusRequestedLength = 2
        Assert.Equal(1, CInt(Feed(New ModBusHandle, New Byte() {1, 3, 2, &H12, &H34, &HB5, &H33}, buf)(6)))
    End Sub

    <Fact>
    Public Sub BlockSettingsOutOfRangeFallBackToTheDefaults()
        ' Address 100 is kept. The words per block (124) and the block count (0) are not accepted,
        ' so both take their defaults.
        SetMBVars(100, 124, 0)
        Assert.Equal(100, CInt(MBDtAddrVar))
        Assert.Equal(MBWordOfBlckDef, MBWordOfBlckVar)
        Assert.Equal(MBNumOfBlckDef, MBNumOfBlckVar)
        ' "70000" lies outside the address range, so SetTxtVar gives back the default.
        Assert.Equal(MBDtAddrDef, CUShort(SetTxtVar("70000", MBDtAddrMin, MBDtAddrMax, MBDtAddrDef)))
    End Sub

    ''' <summary>
    ''' BinaryWriter writes each word as two bytes, low byte first, then the checksum as four bytes.
    ''' The file's path is returned.
    ''' </summary>
    Private Shared Function WritePrmFile(ByVal words() As UInt16, ByVal checksum As UInt32) As String
        Dim fileName As String = Path.GetTempFileName()
        Using writer As New BinaryWriter(File.Create(fileName))
            For Each word As UInt16 In words
                writer.Write(word)
            Next
            writer.Write(checksum)
        End Using
        Return fileName
    End Function

    <Fact>
    Public Sub ParameterFileWithTheRightChecksumFillsHeaderAndWords()
        ' The file holds three header words and then CnfgRegSize data words. Its checksum is the
        ' sum of all words: 1+2+3+10+20+65535 = 65571, which does not fit in 16 bits.
        Dim words(3 + CnfgRegSize - 1) As UInt16
        words(0) = 1 : words(1) = 2 : words(2) = 3
        words(3) = 10 : words(4) = 20 : words(3 + CnfgRegSize - 1) = 65535
        Dim data(CnfgRegSize) As UInt16

        Assert.True(ReadPrmFromFile(WritePrmFile(words, 1 + 2 + 3 + 10 + 20 + 65535), data, CnfgRegSize))
        ' The header words go to the module's PrmTypInfo, and the data words go into data from
        ' index 0.
        Assert.Equal(New UInt16() {1, 2, 3}, PrmTypInfo.Take(3).ToArray())
        Assert.Equal(10, CInt(data(0)))
        Assert.Equal(20, CInt(data(1)))
        Assert.Equal(65535, CInt(data(CnfgRegSize - 1)))
    End Sub

    <Fact>
    Public Sub WriteChecksumIsTheByteSumHighByteFirst()
        ' 128 × 255 = 32640 = &H7F80, which is returned high byte first.
        Assert.Equal(New Byte() {&H7F, &H80}, CheckSumWrite(Enumerable.Repeat(CByte(255), 128).ToArray()))
    End Sub

    <Fact>
    Public Sub ShortAndCyrillicTextSurvivesTheDeviceStringEncoding()
        ' The decoded string is trimmed of zero characters. A trailing space must survive, and an
        ' empty string comes back empty without trimming.
        Assert.Equal("Да", CommonFunctions.ChrToStrDtkm(CommonFunctions.StrToChrDtkm("Да")).TrimEnd(ChrW(0)))
        Assert.Equal("Да ", CommonFunctions.ChrToStrDtkm(CommonFunctions.StrToChrDtkm("Да ")).TrimEnd(ChrW(0)))
        Assert.Equal("", CommonFunctions.ChrToStrDtkm(CommonFunctions.StrToChrDtkm("")))
    End Sub

    <Fact>
    Public Sub TcpHeaderCarriesIdAndLengthBigEndian()
        Dim pdu() As Byte = {1, 3, 0, 0, 0, 1, &H84, &HA}
        ' The header is 6 bytes: the id &H103 as 1, 3, protocol 0, 0 and the length 8 as 0, 8. The
        ' whole PDU follows, unit byte included, and the id is also kept in MBTcpFncId.
        Dim frame() As Byte = CreateMbTcpHeader(&H103, pdu, 8)

        Assert.Equal(New Byte() {1, 3, 0, 0, 0, 8, 1, 3, 0, 0, 0, 1, &H84, &HA}, frame)
        Assert.Equal(&H103, CInt(MBTcpFncId))
    End Sub

End Class
