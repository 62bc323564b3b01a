''' <summary>
''' Builds request frames and decodes reply frames one byte at a time. Both share ModBusCRC:
''' building a request resets and overwrites it, so a request must not be built while a reply is
''' part way through the receive states.
''' </summary>
Public Class ModBusHandle

    ''' <summary>
    ''' Get returns the array itself, not a copy, so writes through it change TmpBlockCheckSum.
    ''' </summary>
    Public Property Get_TmpBlockCheckSum() As Byte()
        Get
            Return TmpBlockCheckSum
        End Get

        Set(value As Byte())
            TmpBlockCheckSum = value
        End Set
    End Property

    Public MBFuncErrValue As Byte
    Public MBFuncErrCode As Byte
    Public ModBusDataByteNum As Byte
    Public SRStatus As Byte
    Public ModBusBufPtr As Integer
    Public ModBusDataLen As Integer
    Public ModBusCRC As Integer
    Public TmpBlockCheckSum(0 To 251) As Byte 'Variable to save the check sum before the EEPROM operations

    Sub New()
        ModBusDataByteNum = 0
        ModBusBufPtr = 0
        ModBusDataLen = 0
        ' 0xFFFF is the CRC seed that every frame starts from.
        ModBusCRC = &HFFFF
        MBFuncErrValue = 0
        MBFuncErrCode = 0
        SRStatus = 0
    End Sub

    ''' <summary>
    ''' Feed one received byte per call. Returns 1 only on the call that completes a frame whose CRC
    ''' matches, otherwise 0. buf must hold at least 256 bytes because the CRC bytes always go to
    ''' indexes 254 and 255. Bytes are ignored until one equals SlaveID.
    ''' </summary>
    Public Function ModBusReceiveDataHandle(SRKey As Byte, ByRef buf As Byte(), SlaveID As Byte) As Byte

        Dim ModBusOK As Byte = 0

        Select Case SRStatus
            Case 0
                If (SRKey = SlaveID) Then ' begin a valid frame
                    ModBusCRC = &HFFFF
                    buf(0) = SRKey
                    ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                    SRStatus = 1
                End If

            Case 1
                buf(1) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                ' Read replies skip states 2 to 4. Clearing buf(4) here keeps it from holding a
                ' byte left over from an earlier write reply.
                buf(4) = 0   'buf(3) byte in Modbus frame, begin of data length, here is only 1 frame, so: AA-55-xx-xx-00-len-00...FF-AF
                'function code
                If (SRKey = &H3) Then 'read holding register only support AA-55-xx-00-00-len-XX...FF
                    SRStatus = 5
                ElseIf ((SRKey = &H10) Or (SRKey = &H6)) Then ' write holding register
                    SRStatus = 2
                ElseIf (SRKey = (&H83) Or (SRKey = (&H86)) Or (SRKey = (&H90))) Then 'read 3, send 6 8 16 can also
                    ' An exception reply carries one code byte. It is stored at buf(6) and kept in
                    ' MBFuncErrCode before the CRC.
                    ModBusBufPtr = 6
                    ModBusDataLen = 1
                    SRStatus = 6
                Else
                    ' Any other function code drops the frame and waits for the next SlaveID byte.
                    SRStatus = 0
                End If

                MBFuncErrValue = SRKey
            Case 2
                buf(2) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                SRStatus = 3

            Case 3
                buf(3) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                SRStatus = 4

            Case 4
                buf(4) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                SRStatus = 5

            Case 5
                buf(5) = SRKey   ' byte count of contained data NOT including byte count or CRC
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                ' Only read replies carry data after the byte count. Write replies go straight to
                ' the CRC once six bytes are in.
                If (buf(1) = &H3) Then
                    ModBusBufPtr = 6
                    'Must add check the frame length is correct sometime the PC receive the frame correct when using RS485
                    '20131125 Add
                    If (MBVariable.ConnectionDataPack.ConnectionType = MBVariable.enCommunicationType.RS485) Then
                        ' The 0xF6 (246) cap keeps data within buf(6) to buf(251), clear of the
                        ' CRC slots at 254 and 255. On RS485 the count must also equal the
                        ' requested length. Otherwise no data is stored, and the next two bytes
                        ' are taken as the CRC, which was computed over the header only.
                        If ((buf(5) <= (&HF6Us)) And (MBVariable.GlobalModbusRequestedLength = buf(5))) Then
                            'END 20131125 Add
                            ModBusDataLen = buf(5)
                            SRStatus = 6
                        Else
                            ModBusDataLen = &HF6Us
                            SRStatus = 7
                        End If
                    Else
                        'This part for RS232 communication
                        If (buf(5) <= (&HF6Us)) Then
                            ModBusDataLen = buf(5)
                        Else
                            ' An over-long count is cut to 246. The bytes after the first 246 are
                            ' then read as the CRC.
                            ModBusDataLen = &HF6Us
                        End If

                        SRStatus = 6
                    End If
                Else
                    SRStatus = 7
                End If

            Case 6 ' receive data byte according to actual byte count.
                MBFuncErrCode = SRKey
                buf(ModBusBufPtr) = SRKey
                ModBusBufPtr = ModBusBufPtr + 1
                ModBusDataLen = ModBusDataLen - 1
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                If (ModBusDataLen = 0) Then
                    SRStatus = 7
                End If

            Case 7  ' receive low CRC byte
                buf(254) = SRKey
                SRStatus = 8

            Case 8 ' receive high CRC byte and also frame end
                buf(255) = SRKey
                ' The CRC is sent low byte first and does not cover itself. Example: a running CRC
                ' of 0x1234 matches buf(254)=0x34 and buf(255)=0x12. Each completed frame is
                ' logged with its CRC result.
                If ((buf(255) = ((ModBusCRC \ &H100) And &HFFUS)) And (buf(254) = (ModBusCRC And &HFFUS))) Then
                    SRStatus = 0
                    ModBusOK = 1
                    'Create Log file
                    MBVariable.CreateLogFile(MBVariable.MBRxBuf, "CRC OK", DateTime.Now)
                Else
                    'Create Log file
                    MBVariable.CreateLogFile(MBVariable.MBRxBuf, "CRC ERROR", DateTime.Now)
                End If

                ' The state returns to 0 whether or not the CRC matched. A bad frame is dropped,
                ' and the next SlaveID byte starts a new one.
                SRStatus = 0

            Case 9 ' Waitting for CRC Error Recovery

            Case Else
                SRStatus = 0


        End Select


        Return ModBusOK

    End Function

    ''' <summary>
    ''' Same states as ModBusReceiveDataHandle, but for function code 0x43 replies. The received
    ''' byte count includes two trailing bytes that end up in buf(2) and buf(3). Write replies end
    ''' after four header bytes.
    ''' </summary>
    Public Function ModBusReceiveDataHandleSerDaltero(SRKey As Byte, ByRef buf As Byte(), SlaveID As Byte) As Byte

        Dim ModBusOK As Byte = 0


        Select Case SRStatus
            Case 0
                If (SRKey = SlaveID) Then ' begin a valid frame
                    ModBusCRC = &HFFFF
                    buf(0) = SRKey
                    ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                    SRStatus = 1
                End If

            Case 1
                buf(1) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                buf(4) = 0   'buf(3) byte in Modbus frame, begin of data length, here is only 1 frame, so: AA-55-xx-xx-00-len-00...FF-AF
                'function code
                If (SRKey = &H43) Then 'read holding register only support AA-55-xx-00-00-len-XX...FF
                    SRStatus = 5
                ElseIf ((SRKey = &H10) Or (SRKey = &H6)) Then ' write holding register
                    SRStatus = 2
                ElseIf (SRKey = (&H83) Or (SRKey = (&H86)) Or (SRKey = (&H90))) Then 'read 3, send 6 8 16 can also
                    ModBusBufPtr = 6
                    ModBusDataLen = 1
                    SRStatus = 6
                Else
                    SRStatus = 0
                End If

                MBFuncErrValue = SRKey
            Case 2
                buf(2) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                SRStatus = 3

            Case 3
                buf(3) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                ' Write replies here have four header bytes; buf(4) and buf(5) are not received.
                SRStatus = 7

            Case 4
                buf(4) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                SRStatus = 5

            Case 5
                ' buf(5) keeps the count minus the two trailing bytes, and this reduced value is
                ' compared with the requested length. A count of 0 or 1 wraps to 254 or 255, past
                ' the cap, so it is handled as an over-long count.
                buf(5) = (SRKey - 2) And &HFF   ' byte count of contained data NOT including byte count or CRC
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                If (buf(1) = &H43) Then
                    ModBusBufPtr = 6
                    'Must add check the frame length is correct sometime the PC receive the frame correct when using RS485
                    '20131125 Add
                    If (MBVariable.ConnectionDataPack.ConnectionType = MBVariable.enCommunicationType.RS485) Then
                        ' The cap is tested on the raw count, but the requested length is compared
                        ' with the reduced one.
                        If ((SRKey <= (&HF6Us)) And (MBVariable.GlobalModbusRequestedLength = buf(5))) Then
                            'END 20131125 Add
                            ModBusDataLen = SRKey
                            SRStatus = 6
                        Else
                            ModBusDataLen = &HF6Us
                            SRStatus = 7
                        End If
                    Else
                        'This part for RS232 communication
                        If (buf(5) <= (&HF6Us)) Then
                            ' The cap is tested on buf(5), so raw counts up to 0xF8 are read in
                            ' full. Their first 246 bytes still end at buf(251).
                            ModBusDataLen = SRKey
                        Else
                            ModBusDataLen = &HF6Us
                        End If

                        SRStatus = 6
                    End If
                Else
                    SRStatus = 7
                End If

            Case 6 ' receive data byte according to actual byte count.
                MBFuncErrCode = SRKey
                '20130923
                If (ModBusDataLen - 2 > 0) Then
                    buf(ModBusBufPtr) = SRKey
                Else
                    If (ModBusDataLen = 2) Then
                        buf(2) = SRKey
                    ElseIf (ModBusDataLen = 1) Then
                        buf(3) = SRKey
                    End If
                End If
                'End 20130923
                ModBusBufPtr = ModBusBufPtr + 1
                ModBusDataLen = ModBusDataLen - 1
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                If (ModBusDataLen = 0) Then
                    SRStatus = 7
                End If

            Case 7  ' receive low CRC byte
                buf(254) = SRKey
                SRStatus = 8

            Case 8 ' receive high CRC byte and also frame end
                buf(255) = SRKey
                If ((buf(255) = ((ModBusCRC \ &H100) And &HFFUS)) And (buf(254) = (ModBusCRC And &HFFUS))) Then
                    SRStatus = 0
                    ModBusOK = 1
                    'Create Log file
                    MBVariable.CreateLogFile(MBVariable.MBRxBuf, "CRC OK", DateTime.Now)
                Else
                    'Create Log file
                    MBVariable.CreateLogFile(MBVariable.MBRxBuf, "CRC ERROR", DateTime.Now)
                End If

                SRStatus = 0

            Case 9 ' Waitting for CRC Error Recovery

            Case Else
                SRStatus = 0


        End Select


        Return ModBusOK

    End Function

    ''' <summary>
    ''' Like ModBusReceiveDataHandleSerDaltero, but the caller supplies the start address. It is
    ''' written to buf(2) and buf(3) when the frame starts. The two trailing data bytes go into the
    ''' CRC but are not stored. Write replies overwrite the preloaded address in states 2 and 3.
    ''' </summary>
    Public Function ModBusReceiveDataHandleDaltero(SRKey As Byte, ByRef buf As Byte(), SlaveID As Byte, StartAdrHigh As Byte, StartAdrLow As Byte) As Byte

        Dim ModBusOK As Byte = 0


        Select Case SRStatus
            Case 0
                If (SRKey = SlaveID) Then ' begin a valid frame
                    ModBusCRC = &HFFFF
                    buf(0) = SRKey
                    ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                    buf(2) = StartAdrHigh
                    buf(3) = StartAdrLow
                    SRStatus = 1
                End If

            Case 1
                buf(1) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                buf(4) = 0   'buf(3) byte in Modbus frame, begin of data length, here is only 1 frame, so: AA-55-xx-xx-00-len-00...FF-AF
                'function code
                If (SRKey = &H43) Then 'read holding register only support AA-55-xx-00-00-len-XX...FF
                    SRStatus = 5
                ElseIf ((SRKey = &H10) Or (SRKey = &H6)) Then ' write holding register
                    SRStatus = 2
                ElseIf (SRKey = (&H83) Or (SRKey = (&H86)) Or (SRKey = (&H90))) Then 'read 3, send 6 8 16 can also
                    ModBusBufPtr = 6
                    ModBusDataLen = 1
                    SRStatus = 6
                Else
                    SRStatus = 0
                End If

                MBFuncErrValue = SRKey
            Case 2
                buf(2) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                SRStatus = 3

            Case 3
                buf(3) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                SRStatus = 4

            Case 4
                buf(4) = SRKey
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                SRStatus = 5

            Case 5
                buf(5) = (SRKey - 2) And &HFF   ' byte count of contained data NOT including byte count or CRC
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                If (buf(1) = &H43) Then
                    ModBusBufPtr = 6
                    'Must add check the frame length is correct sometime the PC receive the frame correct when using RS485
                    '20131125 Add
                    If (MBVariable.ConnectionDataPack.ConnectionType = MBVariable.enCommunicationType.RS485) Then
                        If ((SRKey <= (&HF6Us)) And (MBVariable.GlobalModbusRequestedLength = buf(5))) Then
                            'END 20131125 Add
                            ModBusDataLen = SRKey
                            SRStatus = 6
                        Else
                            ModBusDataLen = &HF6Us
                            SRStatus = 7
                        End If
                    Else
                        'This part for RS232 communication
                        If (buf(5) <= (&HF6Us)) Then
                            ModBusDataLen = SRKey
                        Else
                            ModBusDataLen = &HF6Us
                        End If

                        SRStatus = 6
                    End If
                Else
                    SRStatus = 7
                End If

            Case 6 ' receive data byte according to actual byte count.
                MBFuncErrCode = SRKey
                '20130923
                If (ModBusDataLen - 2 > 0) Then
                    buf(ModBusBufPtr) = SRKey

                End If
                'End 20130923
                ModBusBufPtr = ModBusBufPtr + 1
                ModBusDataLen = ModBusDataLen - 1
                ModBusCRC = CheckCRC(SRKey, ModBusCRC)
                If (ModBusDataLen = 0) Then
                    SRStatus = 7
                End If

            Case 7  ' receive low CRC byte
                buf(254) = SRKey
                SRStatus = 8

            Case 8 ' receive high CRC byte and also frame end
                buf(255) = SRKey
                If ((buf(255) = ((ModBusCRC \ &H100) And &HFFUS)) And (buf(254) = (ModBusCRC And &HFFUS))) Then
                    SRStatus = 0
                    ModBusOK = 1
                    'Create Log file
                    MBVariable.CreateLogFile(MBVariable.MBRxBuf, "CRC OK", DateTime.Now)
                Else
                    'Create Log file
                    MBVariable.CreateLogFile(MBVariable.MBRxBuf, "CRC ERROR", DateTime.Now)
                End If

                SRStatus = 0

            Case 9 ' Waitting for CRC Error Recovery

            Case Else
                SRStatus = 0


        End Select


        Return ModBusOK

    End Function

    ''' <summary>
    ''' Modbus CRC-16 with reflected polynomial 0xA001, one byte per call. Callers seed it with
    ''' 0xFFFF and chain calls by passing the previous result. The result stays within 0 to 0xFFFF.
    ''' </summary>
    Public Function CheckCRC(Data As Byte, DataCRC As Integer) As Integer

        Dim CRCLowBit As Byte
        Dim j As Byte
        Dim tmp_StCRC As Integer = DataCRC
        tmp_StCRC = tmp_StCRC Xor Data

        For j = 0 To 7

            CRCLowBit = CByte(tmp_StCRC And &H1)
            ' Shift All bit to the to right one bit
            tmp_StCRC = (tmp_StCRC \ 2) And &H7FFF

            ' if the bit shifted out is 1 then XOR with poly
            If (CRCLowBit = 1) Then
                tmp_StCRC = tmp_StCRC Xor &HA001
            End If

        Next

        Return tmp_StCRC
    End Function

    ''' <summary>
    ''' Builds an 8-byte read request: SlvAddr, 0x03, address high and low, 0, NumOfReg, CRC low,
    ''' CRC high. Returns the length to send. Only the low 16 bits of DataAddr are sent; for
    ''' example, 0x1234 gives 0x12 then 0x34.
    ''' </summary>
    Public Function MBReadHoldingRegister(SlvAddr As Byte, DataAddr As Integer, NumOfReg As Byte, ByRef ModBusTxBuf As Byte()) As Byte
        Dim tmpByte As Byte

        ModBusCRC = &HFFFF   'Clear CRC buf
        ModBusTxBuf(0) = SlvAddr
        ModBusCRC = CheckCRC(SlvAddr, ModBusCRC)
        ModBusTxBuf(1) = &H3
        ModBusCRC = CheckCRC(&H3, ModBusCRC)
        tmpByte = ((DataAddr \ (&H100US)) And &HFFUS)
        ModBusTxBuf(2) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        tmpByte = (DataAddr And (&HFFUS))
        ModBusTxBuf(3) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        ' The high byte of the register count is always 0, so at most 255 registers can be
        ' requested.
        ModBusTxBuf(4) = 0
        ModBusCRC = CheckCRC(&H0, ModBusCRC)
        tmpByte = (NumOfReg And &HFFUS)
        ModBusTxBuf(5) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        tmpByte = (ModBusCRC And &HFFUS)
        ModBusTxBuf(6) = tmpByte
        tmpByte = ((ModBusCRC \ (&H100US)) And &HFFUS)
        ModBusTxBuf(7) = tmpByte

        Return 8
    End Function


    ''' <summary>
    ''' Same frame as MBReadHoldingRegister, but with function code 0x23.
    ''' </summary>
    Public Function MBReadHoldingRegisterDaltero(SlvAddr As Byte, DataAddr As Integer, NumOfReg As Byte, ByRef ModBusTxBuf As Byte()) As Byte
        Dim tmpByte As Byte

        ModBusCRC = &HFFFF   'Clear CRC buf
        ModBusTxBuf(0) = SlvAddr
        ModBusCRC = CheckCRC(SlvAddr, ModBusCRC)
        ModBusTxBuf(1) = &H23
        ModBusCRC = CheckCRC(&H23, ModBusCRC)
        tmpByte = ((DataAddr \ (&H100US)) And &HFFUS)
        ModBusTxBuf(2) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        tmpByte = (DataAddr And (&HFFUS))
        ModBusTxBuf(3) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        ModBusTxBuf(4) = 0
        ModBusCRC = CheckCRC(&H0, ModBusCRC)
        tmpByte = (NumOfReg And &HFFUS)
        ModBusTxBuf(5) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        tmpByte = (ModBusCRC And &HFFUS)
        ModBusTxBuf(6) = tmpByte
        tmpByte = ((ModBusCRC \ (&H100US)) And &HFFUS)
        ModBusTxBuf(7) = tmpByte

        Return 8
    End Function

    ''' <summary>
    ''' Builds a write-multiple request using NumOfReg registers from DataBuf, starting at
    ''' DtBufRegOffset. ModBusTxBuf needs 9 + 2 * NumOfReg bytes. Example: 2 registers give byte
    ''' count 4, data in bytes 7 to 10, CRC in 11 and 12, and a return value of 13.
    ''' </summary>
    Public Function MBWriteMultipleRegister(SlvAddr As Byte, DataAddr As Integer, NumOfReg As Byte, ByRef ModBusTxBuf As Byte(), DataBuf As UInt16(), DtBufRegOffset As UInt16) As Byte
        Dim i As Integer
        Dim tmpByte As Byte
        Dim tmpNumOfByte As Byte
        Dim tmpReg As UInt16 = 0

        ModBusCRC = &HFFFF   'Clear CRC buf
        ModBusTxBuf(0) = SlvAddr
        ModBusCRC = CheckCRC(SlvAddr, ModBusCRC)
        ModBusTxBuf(1) = &H10
        ModBusCRC = CheckCRC(&H10, ModBusCRC)
        tmpByte = ((DataAddr \ (&H100US)) And &HFFUS)
        ModBusTxBuf(2) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        tmpByte = (DataAddr And (&HFFUS))
        ModBusTxBuf(3) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        ModBusTxBuf(4) = 0
        ModBusCRC = CheckCRC(&H0, ModBusCRC)
        tmpByte = (NumOfReg And &HFFUS)
        ModBusTxBuf(5) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        ' NumOfReg must be at most 123 so that both the byte count and the returned length fit in
        ' a Byte.
        tmpByte = NumOfReg * 2
        tmpNumOfByte = tmpByte
        ModBusTxBuf(6) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        ' A NumOfReg of 0 skips the loop and gives a 9-byte frame with byte count 0.
        For i = 0 To NumOfReg - 1
            tmpReg = DataBuf(DtBufRegOffset + i)
            'For Address L_H
            tmpByte = ((tmpReg \ (256US)) And 255US)
            ModBusTxBuf((7 + (2 * i))) = tmpByte
            ModBusCRC = CheckCRC(tmpByte, ModBusCRC)

            tmpByte = (tmpReg And 255US)
            ModBusTxBuf((8 + (2 * i))) = tmpByte
            ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        Next
        tmpByte = (ModBusCRC And (255US))
        ModBusTxBuf((7 + tmpNumOfByte)) = tmpByte
        tmpByte = ((ModBusCRC \ 256US) And 255US)
        ModBusTxBuf((8 + tmpNumOfByte)) = tmpByte

        Return 9 + tmpNumOfByte
    End Function

    ''' <summary>
    ''' Builds an 8-byte write-single request: SlvAddr, 0x06, address high and low, value high and
    ''' low, CRC low and high.
    ''' </summary>
    Public Function MBWriteSingleRegister(SlvAddr As Byte, DataAddr As Integer, RegData As UInt16, ByRef ModBusTxBuf As Byte()) As Byte
        Dim tmpByte As Byte
        Dim tmpReg As UInt16 = 0

        ModBusCRC = &HFFFF   'Clear CRC buf
        ModBusTxBuf(0) = SlvAddr
        ModBusCRC = CheckCRC(SlvAddr, ModBusCRC)
        ModBusTxBuf(1) = 6
        ModBusCRC = CheckCRC(6, ModBusCRC)
        tmpByte = ((DataAddr \ 256US) And (255US))
        ModBusTxBuf(2) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        tmpByte = ((DataAddr) And 255US)
        ModBusTxBuf(3) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        tmpByte = ((RegData \ 256US) And 255US)
        ModBusTxBuf(4) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        tmpByte = ((RegData) And 255US)
        ModBusTxBuf(5) = tmpByte
        ModBusCRC = CheckCRC(tmpByte, ModBusCRC)
        tmpByte = ((ModBusCRC) And 255US)
        ModBusTxBuf(6) = tmpByte
        tmpByte = ((ModBusCRC \ 256US) And 255US)
        ModBusTxBuf(7) = tmpByte

        Return 8
    End Function

End Class
