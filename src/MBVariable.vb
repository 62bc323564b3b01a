' Acts as a Modbus master for one slave over a serial port, a Modbus TCP socket or a USB HID link,
' and keeps every setting, buffer and status flag in module-level fields that the rest of the
' program shares. A caller first connects with ConnectDevice, sets the address and block sizes
' with SetMBVars, then calls Glb_ReadHoldingRegister, Glb_WriteMultiRegister or
' Glb_WriteSingleRegister. Those split the work into blocks and retries and call Glb_SendRequet
' once per attempt. Replies come back through the serial DataReceived event, the TCP receive paths
' or the HID read callback; each fills MBRxBuf and sets MBDataStatus and
' MBHandFunction.MBFuncErrValue, which the waiting loops read. Waits spin on TimeOutFlag, which
' Tmr_TimeOut sets, while Application.DoEvents keeps the UI alive; FastRqstRspns or a cleared
' AllLoopEnable ends them early. Sent frames, replies and failures are appended to a text log
' beside the executable.
Option Explicit On

Imports System.Threading
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text


Module MBVariable

    Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)

    ''' <summary>
    ''' Matches myInputReport.Read so it can be run with BeginInvoke; the ByRef myDeviceDetected,
    ''' readBuffer and success come back through EndInvoke in GetInputReportData, which is how the
    ''' HID reply bytes reach the parser.
    ''' </summary>
    Delegate Sub ReadInputReportDelegate(ByVal hidHandle As SafeFileHandle, _
                                       ByVal readHandle As SafeFileHandle, _
                                       ByVal writeHandle As SafeFileHandle, _
                                       ByRef myDeviceDetected As Boolean, _
                                       ByRef readBuffer() As Byte, _
                                       ByRef success As Boolean)


    Public GensetMultiLoadParameters(10) As Short

    ''' <summary>
    ''' Durations in milliseconds of recent request blocks on a TCP link; CalculateTCP_Delay keeps
    ''' at most ten, drops the oldest first and averages them into MBTimeOutVar.
    ''' </summary>
    Public TCPPackageTimingList As New List(Of Int32)

    ''' <summary>
    ''' Set True by AsyncSend when a BeginSend started in WriteAsyncData completes; no code in this
    ''' module sets it back to False.
    ''' </summary>
    Public TCP_SendState As Boolean = False

    ''' <summary>
    ''' Index names for GensetMultiLoadParameters; the highest value, AddWait = 10, equals that
    ''' array's upper bound, so every member is a valid index.
    ''' </summary>
    Public Enum enGensetMultiLoadParameters
        Substraction = 0
        Add = 1
        Load1 = 2
        Load2 = 3
        Load3 = 4
        Load4 = 5
        load5 = 6
        SubstractionStart = 7
        SubstractionWait = 8
        AddStart = 9
        AddWait = 10
    End Enum

    ''' <summary>
    ''' Compared with ConnectionDataPack.ConnectionType by the reply parsers: USB HID (type 3) sets
    ''' GlobalModbusRequestedLength, so only its read replies are checked against it.
    ''' </summary>
    Public Enum enCommunicationType
        RS485 = 3
    End Enum

#Region "ProgressStatus"
    Private TmpFirstLine As Boolean = False
    ''' <summary>
    ''' Reply data length in bytes for a USB read, twice MBWordOfBlckVar, set in the USB branch of
    ''' Glb_SendRequet before the report is sent.
    ''' </summary>
    Public GlobalModbusRequestedLength As Integer = 0
    Public Const EXCEPTION_MSG_PERMISSION As Boolean = False
#End Region


#Region "DevStsPrgr"
    ''' <summary>
    ''' Chooses how CalculateTCP_Delay works: False fixes 10 attempts and a 5000 ms timeout, True
    ''' switches to 5 attempts and a timeout derived from measured block times.
    ''' </summary>
    Public TCP_Version_33 As Boolean = False
    Public GlobalModBus_ConnectionType As Integer
    ''' <summary>
    ''' Status strip items assigned by a form; Glb_SetTxRxLed swaps the LED images, and the read and
    ''' write functions write error text to StateLabel and advance StateProgress once per block.
    ''' </summary>
    Public StateLedTx As ToolStripLabel
    Public StateLedRx As ToolStripLabel
    Public StateDataReady As ToolStripLabel
    Public StateLabel As New ToolStripLabel
    Public StateProgress As ToolStripProgressBar
#End Region

#Region "MbVariables"
    ''' <summary>
    ''' Connection settings in force, taken from _ConnectionStructure by ConnectDevice; its
    ''' ConnectionType chooses the transport branch in Glb_SendRequet and the close rules in the
    ''' block loops.
    ''' </summary>
    Public ConnectionDataPack As ConnectionParameters

    Public UserFuncStrLength As Byte = 0
    ''' <summary>
    ''' Device firmware version; GetReadType reads its hexadecimal digits as a decimal number with
    ''' one decimal place, so 98 (&amp;H62) means 6.2.
    ''' </summary>
    Public SWVersion As Double = 0
    Public SerialArr(256) As Byte
    ''' <summary>
    ''' 252 bytes gathered over two TCP replies by CrcCntrl: indices 0 to 123 from the marked first
    ''' reply, 124 to 251 from the second, then checked as one block.
    ''' </summary>
    Public CrcTcpArr(251) As Byte
    Public IsCrcTcpBlock As Boolean = False
    ''' <summary>
    ''' Checksum expected for CrcTcpArr, read high byte first from bytes 11 and 12 of the first
    ''' reply; reset to 0 whenever a check fails.
    ''' </summary>
    Public CrcTcpTmpVal As UInt32 = 0
    ''' <summary>
    ''' Number of attempts whose result was neither 1 nor 2, reset at the start of each
    ''' Glb_ReadHoldingRegister; CreateLogFile prints it at the start of most log lines.
    ''' </summary>
    Private FailCount As Byte = 0
    Public ComPortNo As Byte = 0
    ''' <summary>
    ''' Chooses the byte parser in MBSerPort_DataReceived: "ModBusDaltero" selects
    ''' ModBusReceiveDataHandleSerDaltero, any other value the plain parser. Glb_SendRequet sets it
    ''' for each request type it sends.
    ''' </summary>
    Public FuncCode As String = ""
    Public ConnectStatus As Boolean = False      'true if connection exist to device
    Public ConnectProper As String = ""
    ''' <summary>
    ''' Builds request frames into MBTxBuf and parses reply bytes into MBRxBuf; its SRStatus,
    ''' MBFuncErrValue and MBFuncErrCode are the result that the polling loops read after each
    ''' attempt.
    ''' </summary>
    Public MBHandFunction As New ModBusHandle
    ''' <summary>
    ''' Reply frame as assembled by the parsers or copied from a TCP reply: a read's register data
    ''' starts at index 6, a single write's echo fills indices 0 to 5. Received frames are logged
    ''' only when index 254 or 255 is non-zero.
    ''' </summary>
    Public MBRxBuf(256) As Byte
    ''' <summary>
    ''' Request frame built by MBHandFunction; only the first wlength bytes returned by the builder
    ''' are sent, while the log prints the first 256 bytes.
    ''' </summary>
    Public MBTxBuf(256) As Byte
    Public MBWrBuf(256) As Byte
    ''' <summary>
    ''' Values for multiple-register writes; MBWriteMultipleRegister takes them from MBWrRegOffset
    ''' onward, so each block of a split write reads its own slice.
    ''' </summary>
    Public MBWrRegBuf(8192) As UInt16
    ''' <summary>
    ''' Destination of read data. Inıt_Data appends each block at MBRdRegBufIx, so after a
    ''' multi-block read the registers lie in address order from index 0.
    ''' </summary>
    Public MBRdRegBuf(8192) As UInt16
    Public TestMBWrRegBuf(8192) As UInt16
    Public TestMBRdRegBuf(8192) As UInt16
    ''' <summary>
    ''' Next free slot in the read destination; Glb_ReadHoldingRegister resets it to 0 once per
    ''' call, not per block, which is what lets blocks append.
    ''' </summary>
    Public MBRdRegBufIx As Integer = 0

    ''' <summary>
    ''' WithEvents lets MBSerPort_DataReceived handle DataReceived; SerialConnect2Device sets the
    ''' port up and opens it.
    ''' </summary>
    Public WithEvents MBSerPort As New System.IO.Ports.SerialPort
    ''' <summary>
    ''' A Windows Forms timer ticks only while the UI message loop runs, which is why every wait
    ''' loop calls Application.DoEvents; Tmr_TimeOut_Tick turns it off after one tick.
    ''' </summary>
    Public WithEvents Tmr_TimeOut As New System.Windows.Forms.Timer

    Public DataReceivedSts As Boolean = False

    ''' <summary>
    ''' Ends the wait loops. Set by Tmr_TimeOut_Tick, by TCPPackage_Recieved after every reply and
    ''' by WriteSyncData on failure; each wait clears it before it starts waiting.
    ''' </summary>
    Public TimeOutFlag As Boolean = False
    ''' <summary>
    ''' Reply state read by the wait loops: 0 means nothing complete yet, 1 a complete reply, 2 a
    ''' TCP reply that cannot be used, such as an unknown function code, a read of the wrong size
    ''' or, in MbTcpRxDataHandle, a mismatched id. The byte parsers return their own values into it.
    ''' </summary>
    Public MBDataStatus As Byte = 0
    ''' <summary>
    ''' Time in whole milliseconds to send one character at the current serial settings, computed in
    ''' SerialConnect2Device and used to size the serial reply timeout.
    ''' </summary>
    Public OneByteTime As UInt16 = 0
    Public AllRcvByteTime As UInt32 = 0
    ''' <summary>
    ''' Word offset into MBWrRegBuf of the block being written, equal to that block's distance from
    ''' the first address: block 3 of 26-word blocks starts at 52.
    ''' </summary>
    Public MBWrRegOffset As UInt16 = 0
    ''' <summary>
    ''' Register value echoed by the last successful Glb_WriteSingleRegister, taken from MBRxBuf(4)
    ''' and MBRxBuf(5); reset to 0 at the start of each call.
    ''' </summary>
    Public MBSnglWrRtnData As UInt16 = 0

    Public Const RcvBytesThr As Byte = 1
    Public Const SlpConst As Integer = 2 'Modebus polling minimum 200ms olmali.100ms oldugunda timeout cok olusuyor.Prclr tutmuyor.

    ''' <summary>
    ''' SerialPort raises DataReceived on a worker thread, not the UI thread. Every byte waiting in
    ''' the port goes one at a time to the parser chosen by FuncCode together with MBRxBuf, and the
    ''' returned status becomes MBDataStatus, so a frame split over several events is completed
    ''' across calls. Errors are shown in a message box and do not reach the caller.
    ''' </summary>
    Public Sub MBSerPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles MBSerPort.DataReceived

        Try
            ' Stops early when AllLoopEnable is cleared; unread bytes stay in the port and are
            ' dropped by DiscardInBuffer before the next serial request.
            While MBSerPort.BytesToRead > 0 And AllLoopEnable = True

                Dim byte_inp1 As Byte = MBSerPort.ReadByte
                If FuncCode = "ModBusDaltero" Then
                    MBDataStatus = MBHandFunction.ModBusReceiveDataHandleSerDaltero(byte_inp1, MBRxBuf, MBSlvAddrVar)
                Else
                    MBDataStatus = MBHandFunction.ModBusReceiveDataHandle(byte_inp1, MBRxBuf, MBSlvAddrVar)
                End If
                ' Counts bytes across events for one request; Glb_SendRequet zeroes it just before
                ' writing the next frame.
                RxBytCntr = RxBytCntr + 1

                Application.DoEvents()

            End While

            If (MBRxBuf(254) <> 0 Or MBRxBuf(255) <> 0) Then
                CreateLogFile(MBRxBuf, "RxBuf", DateTime.Now)
            End If

            ' Set even when no complete frame arrived; the wait loops decide on MBDataStatus, not
            ' on this flag.
            DataReceivedSts = True

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, MsgBxPrgTitleStr)
        End Try

    End Sub

    ''' <summary>
    ''' Called before every attempt so a status or function code left by the previous reply cannot
    ''' end the next wait at once. MBTcpAsycBuffer is not cleared here; WriteAsyncData2 clears it
    ''' just before reading.
    ''' </summary>
    Public Sub ClrMBVars()
        MBHandFunction.SRStatus = 0
        MBDataStatus = 0
        Array.Clear(MBTxBuf, 0, MBTxBuf.Length)
        Array.Clear(MBRxBuf, 0, MBRxBuf.Length)
        Array.Clear(MBTcpSycBuffer, 0, MBTcpSycBuffer.Length)
        MBHandFunction.MBFuncErrValue = 0
    End Sub

    ''' <summary>
    ''' Writes 1 to register 8200 as one single-register request over the USB HID link, finding the
    ''' device first if needed, then waits MBUsbPcktDly milliseconds. No reply is checked. Returns
    ''' False when ConnectStatus is False; an HID exception is shown and rethrown, so the caller
    ''' gets the exception rather than a result.
    ''' </summary>
    Public Function SendBootCommand() As Boolean

        Dim returnState As Boolean = True
        Dim wlength As Byte = 0

        ClrMBVars()
        If ConnectStatus = True Then
            MBRegisterDataVar = 1
            ' Address 8200 lies inside the accepted 0 to 65535 range and one word and one block
            ' are valid, so no default replaces them.
            SetMBVars(8200, 1, 1)
            wlength = MBHandFunction.MBWriteSingleRegister(MBSlvAddrVar, MBDtAddrVar, MBRegisterDataVar, MBTxBuf)

            Try
                ' The HID device is looked up only when not already found, so repeated commands
                ' reuse the open handles.
                If myDeviceDetected = False Then
                    myDeviceDetected = FindTheHid()
                End If
                If myDeviceDetected = True Then
                    ExchangeInputAndOutputReports(wlength)
                End If
            Catch ex As Exception
                returnState = False
                MsgBox(ex.Message, MsgBoxStyle.Information, MsgBxPrgTitleStr)
                Throw
            End Try

            ' With MBUsbPcktDly at 0 the function returns right after the report is sent;
            ' otherwise the timer gives the device that many milliseconds before anything else is
            ' sent.
            If MBUsbPcktDly > 0 Then
                Tmr_TimeOut.Interval = MBUsbPcktDly
                TimeOutFlag = False
                Tmr_TimeOut.Enabled = True
                While (TimeOutFlag = False And AllLoopEnable = True)
                    Application.DoEvents()
                    Thread.Sleep(2)
                End While
            End If

        Else
            returnState = False
        End If

        Return returnState
    End Function

    ''' <summary>
    ''' Same sequence as SendBootCommand with register 8225 in place of 8200.
    ''' </summary>
    Public Function SendBootCommandD470() As Boolean

        Dim returnState As Boolean = True
        Dim wlength As Byte = 0

        ClrMBVars()
        If ConnectStatus = True Then
            MBRegisterDataVar = 1
            SetMBVars(8225, 1, 1)
            wlength = MBHandFunction.MBWriteSingleRegister(MBSlvAddrVar, MBDtAddrVar, MBRegisterDataVar, MBTxBuf)

            Try
                If myDeviceDetected = False Then
                    myDeviceDetected = FindTheHid()
                End If
                If myDeviceDetected = True Then
                    ExchangeInputAndOutputReports(wlength)
                End If
            Catch ex As Exception
                returnState = False
                MsgBox(ex.Message, MsgBoxStyle.Information, MsgBxPrgTitleStr)
                Throw
            End Try

            If MBUsbPcktDly > 0 Then
                Tmr_TimeOut.Interval = MBUsbPcktDly
                TimeOutFlag = False
                Tmr_TimeOut.Enabled = True
                While (TimeOutFlag = False And AllLoopEnable = True)
                    Application.DoEvents()
                    Thread.Sleep(2)
                End While
            End If

        Else
            returnState = False
        End If

        Return returnState
    End Function

    ''' <summary>
    ''' Same sequence as SendBootCommand with register 8231 in place of 8200.
    ''' </summary>
    Public Function SendBootCommandDK70() As Boolean

        Dim returnState As Boolean = True
        Dim wlength As Byte = 0

        ClrMBVars()
        If ConnectStatus = True Then
            MBRegisterDataVar = 1
            SetMBVars(8231, 1, 1)
            wlength = MBHandFunction.MBWriteSingleRegister(MBSlvAddrVar, MBDtAddrVar, MBRegisterDataVar, MBTxBuf)

            Try
                If myDeviceDetected = False Then
                    myDeviceDetected = FindTheHid()
                End If
                If myDeviceDetected = True Then
                    ExchangeInputAndOutputReports(wlength)
                End If
            Catch ex As Exception
                returnState = False
                MsgBox(ex.Message, MsgBoxStyle.Information, MsgBxPrgTitleStr)
                Throw
            End Try

            If MBUsbPcktDly > 0 Then
                Tmr_TimeOut.Interval = MBUsbPcktDly
                TimeOutFlag = False
                Tmr_TimeOut.Enabled = True
                While (TimeOutFlag = False And AllLoopEnable = True)
                    Application.DoEvents()
                    Thread.Sleep(2)
                End While
            End If

        Else
            returnState = False
        End If

        Return returnState
    End Function

    ''' <summary>
    ''' Disabling the timer on its first tick makes each wait last one Interval; the next wait
    ''' enables it again.
    ''' </summary>
    Private Sub Tmr_TimeOut_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Tmr_TimeOut.Tick
        TimeOutFlag = True
        Tmr_TimeOut.Enabled = False
    End Sub

    ''' <summary>
    ''' Copies one block of register values from a read reply into databuf at MBRdRegBufIx and
    ''' advances the index. Each register is two bytes, high byte first, starting at MBRxBuf(6):
    ''' bytes &amp;H12 &amp;H34 give &amp;H1234. When RequestType is RqstTypRdHldRegDaltero the
    ''' block is copied only if the reply echoes MBDtAddrVar; otherwise nothing is copied and the
    ''' index does not move.
    ''' </summary>
    Public Sub Inıt_Data(ByRef databuf() As UInt16)
        Dim regaddrs As Int32
        Dim tmpIx As Integer
        ' Start address carried in MBRxBuf(2) and MBRxBuf(3), high byte first: &H28 &H00 gives
        ' 10240.
        regaddrs = MBRxBuf(2)
        regaddrs = regaddrs << 8
        regaddrs = regaddrs Or MBRxBuf(3)
        Dim tmp As Integer

        If RequestType <> RqstTypRdHldRegDaltero Then
            Dim j2 As Integer

            ' Upper offset of the block: a 64-word block covers offsets 0 to 63 and reads
            ' MBRxBuf(6) through MBRxBuf(133).
            j2 = MBWordOfBlckVar - 1

            For tmpIx = MBDtAddrVar To MBDtAddrVar + j2
                ' Multiplying by 256 moves the byte to the high half; the mask keeps bits 8 to 15
                ' only.
                tmp = MBRxBuf(6 + ((tmpIx - MBDtAddrVar) * 2)) * 256 And &HFF00
                tmp = tmp + (MBRxBuf(7 + ((tmpIx - MBDtAddrVar) * 2)) And &HFF)
                databuf(MBRdRegBufIx) = CType(tmp, UInt16)
                MBRdRegBufIx += 1
            Next

        Else
            If regaddrs = MBDtAddrVar Then
                Dim j As Integer
                j = MBWordOfBlckVar - 1

                For tmpIx = MBDtAddrVar To MBDtAddrVar + j
                    tmp = MBRxBuf(6 + ((tmpIx - MBDtAddrVar) * 2)) * 256 And &HFF00
                    tmp = tmp + (MBRxBuf(7 + ((tmpIx - MBDtAddrVar) * 2)) And &HFF)
                    databuf(MBRdRegBufIx) = CType(tmp, UInt16)
                    MBRdRegBufIx += 1
                Next

            End If
        End If


    End Sub

    ''' <summary>
    ''' Same copy as Inıt_Data for data that starts at MBRxBuf(0) instead of index 6, with no
    ''' address check: offset k reads indices 2k and 2k + 1.
    ''' </summary>
    Public Sub InıtTcp_Data(ByRef databuf() As UInt16)
        Dim j As Integer
        Dim tmpIx As Integer
        Dim tmp As Integer

        j = MBWordOfBlckVar - 1

        For tmpIx = MBDtAddrVar To MBDtAddrVar + j
            tmp = MBRxBuf(((tmpIx - MBDtAddrVar) * 2)) * 256 And &HFF00
            tmp = tmp + (MBRxBuf(((tmpIx - MBDtAddrVar) * 2) + 1) And &HFF)
            databuf(MBRdRegBufIx) = CType(tmp, UInt16)
            MBRdRegBufIx += 1
        Next

    End Sub


    ''' <summary>
    ''' Parses text into an Integer within MinVal to MaxVal. Text that does not convert shows the
    ''' conversion message and returns DefVal; a number out of range returns DefVal silently. With
    ''' limits 1 to 255 and default 5, "300" gives 5 and "12" gives 12.
    ''' </summary>
    Public Function SetTxtVar(ByVal Val As String, ByVal MinVal As Integer, ByVal MaxVal As Integer, ByVal DefVal As Integer) As Integer
        Dim tmp As Integer

        Try
            tmp = CType(Val, Integer)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, MsgBxPrgTitleStr)
            Return DefVal
        End Try

        If (tmp < MinVal Or tmp > MaxVal) Then
            Return DefVal
        Else
            Return tmp
        End If
    End Function

    ''' <summary>
    ''' Byte overload, chosen when all three limits are Bytes. Conversion itself fails for text such
    ''' as "300" or "-1", so those show a message before DefVal is returned, while a valid Byte
    ''' outside MinVal to MaxVal returns DefVal silently.
    ''' </summary>
    Public Function SetTxtVar(ByVal Val As String, ByVal MinVal As Byte, ByVal MaxVal As Byte, ByVal DefVal As Byte) As Byte
        Dim tmp As Byte

        Try
            tmp = CType(Val, Byte)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, MsgBxPrgTitleStr)
            Return DefVal
        End Try

        If (tmp < MinVal Or tmp > MaxVal) Then
            Return DefVal
        Else
            Return tmp
        End If
    End Function

    ''' <summary>
    ''' Sets address, words per block and block count, replacing each value outside its Min to Max
    ''' range by its default instead of clamping it. Since the address range is all of UInt16, Addr
    ''' is always kept; wrd 0 or 124 becomes 64 and blck 0 becomes 1.
    ''' </summary>
    Public Sub SetMBVars(ByVal Addr As UInt16, ByVal wrd As Byte, ByVal blck As Byte)
        If Addr < MBDtAddrMin Or Addr > MBDtAddrMax Then
            MBDtAddrVar = MBDtAddrDef
        Else
            MBDtAddrVar = Addr
        End If

        If (wrd < MBWordOfBlckMin Or wrd > MBWordOfBlckMax) Then
            MBWordOfBlckVar = MBWordOfBlckDef
        Else
            MBWordOfBlckVar = wrd
        End If

        If (blck < MBNumOfBlckMin Or blck > MBNumOfBlckMax) Then
            MBNumOfBlckVar = MBNumOfBlckDef
        Else
            MBNumOfBlckVar = blck
        End If
    End Sub

    ''' <summary>
    ''' Same as the other overload, reading row Ix of a table: column 0 address, column 1 words,
    ''' column 2 blocks. Because the columns are Integer, an address above 65535 or below 0 falls
    ''' back to 10240.
    ''' </summary>
    Public Sub SetMBVars(ByVal param(,) As Integer, ByVal Ix As Integer)
        If (param(Ix, 0) < MBDtAddrMin Or param(Ix, 0) > MBDtAddrMax) Then
            MBDtAddrVar = MBDtAddrDef
        Else
            MBDtAddrVar = param(Ix, 0)
        End If
        If (param(Ix, 1) < MBWordOfBlckMin Or param(Ix, 1) > MBWordOfBlckMax) Then
            MBWordOfBlckVar = MBWordOfBlckDef
        Else
            MBWordOfBlckVar = param(Ix, 1)
        End If
        If (param(Ix, 2) < MBNumOfBlckMin Or param(Ix, 2) > MBNumOfBlckMax) Then
            MBNumOfBlckVar = MBNumOfBlckDef
        Else
            MBNumOfBlckVar = param(Ix, 2)
        End If
    End Sub

#End Region


#Region "TCPSyncVariables"
    ''' <summary>
    ''' MBTcpSyc is the blocking socket used by WriteSyncData; MBTcpAsyc is the non-blocking socket
    ''' used by the WriteAsyncData functions and opened by ConnectDevice for TCP/IP and SCADA links.
    ''' </summary>
    Private MBTcpSyc As Socket
    Private MBTcpAsyc As Socket
    ''' <summary>
    ''' 2049 bytes each, well above the largest Modbus TCP frame of 260 bytes.
    ''' </summary>
    Public MBTcpSycBuffer(2048) As Byte
    Public MBTcpAsycBuffer(2048) As Byte
    Public MBTcpAddrStr As String = ""
    ''' <summary>
    ''' &amp;H1F6 is 502, the standard Modbus TCP port; replaced from
    ''' _ConnectionStructure.ModBusPort on connect.
    ''' </summary>
    Public MBTcpPortNo As UInt16 = &H1F6
    Public MBTcpNtwrkDly As Integer = 20
    ''' <summary>
    ''' Transaction id written into the last header by CreateMbTcpHeader; TCPPackage_Recieved and
    ''' AsyncReceive accept only replies carrying it.
    ''' </summary>
    Public MBTcpFncId As UInt16 = 0 'Servis Fonksiyonu İçin Ayrıldı
#End Region

#Region "TCPSyncFuntions"
    ''' <summary>
    ''' Opens the blocking socket. A host name that is not an address literal is resolved and its
    ''' first address used. Returns Nothing on success and the exception text on failure, so callers
    ''' test for Nothing. The send and receive timeouts of MBTimeOutVar milliseconds are set after
    ''' Connect, so the connect itself waits as long as the system allows.
    ''' </summary>
    Public Function MbTcpConnect(ByVal ip As String, ByVal port As UInt16) As String
        Dim mystr As String = Nothing
        Dim hostEntry As IPHostEntry

        Try
            Dim myipaddress As IPAddress = New IPAddress(0)
            If (IPAddress.TryParse(ip, myipaddress) = False) Then
                hostEntry = Dns.GetHostEntry(ip)
                ' The first resolved address may be IPv4 or IPv6; the socket is created with that
                ' address's family so the two agree.
                ip = hostEntry.AddressList(0).ToString
            End If

            MBTcpSyc = New Socket(IPAddress.Parse(ip).AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            MBTcpSyc.Connect(New IPEndPoint(IPAddress.Parse(ip), port))

            MBTcpSyc.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, MBTimeOutVar)
            MBTcpSyc.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, MBTimeOutVar)
            MBTcpSyc.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Debug, True)

        Catch ex As SystemException
            mystr = ex.Message
            Return mystr
        End Try
        Return mystr
    End Function

    ''' <summary>
    ''' Returns True only when a connected socket was shut down and closed; the field is set to
    ''' Nothing whenever it was set, connected or not. Errors from Shutdown are ignored so Close
    ''' still runs.
    ''' </summary>
    Public Function MbTcpDisConnect() As Boolean
        Dim myret As Boolean = False
        If Not (MBTcpSyc Is Nothing) Then
            If MBTcpSyc.Connected = True Then
                Try
                    MBTcpSyc.Shutdown(SocketShutdown.Both)
                Catch ex As Exception

                End Try
                MBTcpSyc.Close()
                myret = True
            End If
            MBTcpSyc = Nothing
        End If
        Return myret
    End Function

    ''' <summary>
    ''' Opens the socket that Glb_SendRequet uses through WriteAsyncData2, closing a connected one
    ''' first. Connect itself blocks; only afterwards is the socket switched to non-blocking.
    ''' Returns Nothing on success and the exception text otherwise.
    ''' </summary>
    Public Function MbAsyncTcpConnect(ByVal ip As String, ByVal port As UInt16) As String
        Dim mystr As String = Nothing
        Dim hostEntry As IPHostEntry

        Try
            ' Eğer soket açık ise işlemleri yapma
            If Not IsNothing(MBTcpAsyc) Then
                If MBTcpAsyc.Connected = True Then
                    MbAsyncTcpDisConnect()

                End If
            End If

            Dim myipaddress As IPAddress = New IPAddress(0)
            If (IPAddress.TryParse(ip, myipaddress) = False) Then
                hostEntry = Dns.GetHostEntry(ip)
                ip = hostEntry.AddressList(0).ToString
            End If

            MBTcpAsyc = New Socket(IPAddress.Parse(ip).AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            MBTcpAsyc.Connect(New IPEndPoint(IPAddress.Parse(ip), port))
            ' Turns off Nagle's algorithm so a short Modbus frame is sent at once instead of
            ' waiting to be merged with later data.
            MBTcpAsyc.NoDelay = True
            ' With Blocking off, Receive throws instead of waiting when no data is there, so the
            ' callers wait with Socket.Select before reading.
            MBTcpAsyc.Blocking = False
        Catch ex As SystemException
            mystr = ex.Message
            Return mystr
        End Try
        Return mystr
    End Function

    ''' <summary>
    ''' Same teardown as MbTcpDisConnect for the non-blocking socket; TCP_Perform_Connection_Close
    ''' and the reconnect paths call it.
    ''' </summary>
    Public Function MbAsyncTcpDisConnect() As Boolean
        Dim myret As Boolean = False

        If Not (MBTcpAsyc Is Nothing) Then
            If MBTcpAsyc.Connected = True Then
                Try
                    MBTcpAsyc.Shutdown(SocketShutdown.Both)
                Catch ex As Exception

                End Try
                MBTcpAsyc.Close()
                myret = True
            End If

            MBTcpAsyc = Nothing
        End If
        Return myret
    End Function


    ''' <summary>
    ''' Sends one frame on the blocking socket and waits up to the receive timeout for the reply,
    ''' which MbTcpRxDataHandle parses into MBRxBuf. A dropped link is reconnected first. Every
    ''' failure path, including a zero-byte receive that means the peer closed, sets TimeOutFlag and
    ''' MBDataStatus 0, which a waiting caller reports as a timeout.
    ''' </summary>
    Public Sub WriteSyncData(ByVal id As UInt16, ByVal write_data() As Byte)
        If Not (MBTcpSyc Is Nothing) Then
            If Not (MBTcpSyc.Connected = True) Then
                MbTcpDisConnect()
                MbTcpConnect(MBTcpAddrStr, MBTcpPortNo)
            End If
            ' Checked again because the reconnect can fail and leave the field Nothing or
            ' unconnected.
            If Not (MBTcpSyc Is Nothing) AndAlso MBTcpSyc.Connected = True Then
                Try
                    MBTcpSyc.Send(write_data, 0, write_data.Length, SocketFlags.None)
                    Dim retl As Integer = MBTcpSyc.Receive(MBTcpSycBuffer, 0, MBTcpSycBuffer.Length, SocketFlags.None)
                    If retl = 0 Then
                        TimeOutFlag = True
                        MBDataStatus = 0
                        Exit Sub
                    End If
                    MbTcpRxDataHandle(id, MBTcpSycBuffer, MBRxBuf)
                Catch ex As Exception

                    TimeOutFlag = True
                    MBDataStatus = 0
                End Try
            Else
                TimeOutFlag = True
                MBDataStatus = 0
            End If
        Else
            TimeOutFlag = True
            MBDataStatus = 0
        End If
    End Sub

    ''' <summary>
    ''' Parses a Modbus TCP reply: bytes 0 and 1 are the transaction id, 4 and 5 the length, 6 the
    ''' unit id, 7 the function code and 8 the byte count or exception code. A reply is used only
    ''' when both the id and the unit id match; anything else sets MBDataStatus 2. Function codes
    ''' with the high bit set are exception replies and keep their code in MBFuncErrCode.
    ''' </summary>
    Public Sub MbTcpRxDataHandle(ByVal id As UInt16, ByVal TcpRxBuf() As Byte, ByRef read_data() As Byte)
        Dim retId As Integer
        ' High byte first: bytes &H00 &H03 give 3.
        retId = ((TcpRxBuf(0) * 256) And &HFF00) + TcpRxBuf(1)
        If (id = CType(retId, Int16)) And (MBSlvAddrVar = TcpRxBuf(6)) Then
            Select Case TcpRxBuf(7)
                Case &H3
                    ' A read's data goes to index 6, where Inıt_Data expects it; the bounded
                    ' length keeps a large byte count from running past read_data.
                    Array.Copy(TcpRxBuf, 9, read_data, 6, BoundedCopyLength(TcpRxBuf(8), read_data, 6))
                    MBHandFunction.MBFuncErrValue = &H3
                    MBDataStatus = 1
                Case &H6
                    MBHandFunction.MBFuncErrValue = &H6
                    MBDataStatus = 1
                    ' Unit id, function, address and value, six bytes, land at indices 0 to 5,
                    ' where Glb_WriteSingleRegister reads the echoed value from 4 and 5.
                    Array.Copy(TcpRxBuf, 6, read_data, 0, 6)
                Case &H10
                    MBHandFunction.MBFuncErrValue = &H10
                    MBDataStatus = 1
                Case &H83
                    MBHandFunction.MBFuncErrValue = &H83
                    MBDataStatus = 1
                    MBHandFunction.MBFuncErrCode = TcpRxBuf(8)
                Case &H86
                    MBHandFunction.MBFuncErrCode = TcpRxBuf(8)
                    MBHandFunction.MBFuncErrValue = &H86
                    MBDataStatus = 1
                Case &H90
                    MBHandFunction.MBFuncErrValue = &H90
                    MBDataStatus = 1
                    MBHandFunction.MBFuncErrCode = TcpRxBuf(8)
                Case Else
                    MBDataStatus = 2
            End Select
        Else
            MBDataStatus = 2
        End If
    End Sub

    ''' <summary>
    ''' Puts the 6-byte Modbus TCP header before the first NumOfByt bytes of MbDataBuf in a new
    ''' array of NumOfByt + 6 bytes: transaction id at 0 and 1, protocol id 0 at 2 and 3 as left by
    ''' ReDim, length at 4 and 5, frame from 6. Id 3 with 8 bytes gives 00 03 00 00 00 08 and then
    ''' the frame. The id is also kept in MBTcpFncId for reply matching.
    ''' </summary>
    Public Function CreateMbTcpHeader(ByVal id As UInt16, ByVal MbDataBuf() As Byte, ByVal NumOfByt As Byte) As Byte()
        Dim idarr(), nword() As Byte
        Dim mydata() As Byte
        Dim len As UInt16 = NumOfByt
        ReDim mydata(5 + len)
        MBTcpFncId = id
        ' BitConverter uses machine byte order; on a little-endian machine idarr(1) is the high
        ' byte, so the id is written high byte first.
        idarr = BitConverter.GetBytes(CType(id, Int16))
        mydata(0) = idarr(1)
        mydata(1) = idarr(0)
        ' HostToNetworkOrder makes the Int32 big-endian, so on a little-endian machine elements 2
        ' and 3 are the low 16 bits high byte first: 8 gives 00 00 00 08 and the header takes 00
        ' 08.
        nword = BitConverter.GetBytes(System.Net.IPAddress.HostToNetworkOrder(CType(len, Int32)))
        mydata(4) = nword(2)
        mydata(5) = nword(3)
        Array.Copy(MbDataBuf, 0, mydata, 6, len)
        Return mydata
    End Function

    ''' <summary>
    ''' Starts a send and a receive without waiting for either; AsyncSend and AsyncReceive run on
    ''' I/O threads when they finish and update the shared counters and status. Exceptions are
    ''' discarded, so a caller sees only a timeout.
    ''' </summary>
    Public Sub WriteAsyncData(ByVal id As UInt16, ByVal write_data() As Byte)
        If Not (MBTcpAsyc Is Nothing) Then
            If Not (MBTcpAsyc.Connected = True) Then
                MbAsyncTcpDisConnect()
                MbAsyncTcpConnect(MBTcpAddrStr, MBTcpPortNo)
            End If
            If Not (MBTcpAsyc Is Nothing) AndAlso MBTcpAsyc.Connected = True Then
                Try
                    ' use the ipsocket object to send data
                    MBTcpAsyc.BeginSend(write_data, 0, write_data.Length, SocketFlags.None, New AsyncCallback(AddressOf AsyncSend), write_data.Length)
                    MBTcpAsyc.BeginReceive(MBTcpAsycBuffer, 0, MBTcpAsycBuffer.Length, SocketFlags.None, New AsyncCallback(AddressOf AsyncReceive), MBTcpAsyc)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' The send path Glb_SendRequet uses for TCP/IP and SCADA links. Sends the frame, waits up to
    ''' MBTimeOutVar × 5000 microseconds for the socket to become readable, reads once and hands the
    ''' buffer to TCPPackage_Recieved; with MBTimeOutVar 3000 that wait is 15 seconds. If nothing
    ''' arrives, nothing is set here and the caller's timer ends the wait. A SocketException closes
    ''' the link and stops polling through TCP_Perform_Connection_Close; other exceptions are
    ''' discarded.
    ''' </summary>
    Public Sub WriteAsyncData2(ByVal id As UInt16, ByVal write_data() As Byte)
        Try
            If Not (MBTcpAsyc Is Nothing) Then
                If Not (MBTcpAsyc.Connected = True) Then
                    MbAsyncTcpDisConnect()
                    MbAsyncTcpConnect(MBTcpAddrStr, MBTcpPortNo)
                End If
                If MBTcpAsyc.Connected = True Then
                    ' use the ipsocket object to send data
                    MBTcpAsyc.Send(write_data, 0, write_data.Length, SocketFlags.None)
                    'SYNC
                    Thread.Sleep(2)
                    Dim ReceiveList As New ArrayList
                    ReceiveList.Add(MBTcpAsyc)
                    ' Select removes sockets that are not readable from the list, so a non-empty
                    ' list means data is waiting or the peer closed.
                    Net.Sockets.Socket.Select(ReceiveList, Nothing, Nothing, MBTimeOutVar * 1000 * 5) 'micro
                    If ReceiveList.Count > 0 Then
                        ' Cleared so a shorter reply cannot leave bytes of the previous one in the
                        ' buffer.
                        Array.Clear(MBTcpAsycBuffer, 0, MBTcpAsycBuffer.Length)
                        MBTcpAsyc.Receive(MBTcpAsycBuffer, 0, MBTcpAsycBuffer.Length, SocketFlags.None)
                        TCPPackage_Recieved()
                    End If
                End If
            End If



        Catch ex As Net.Sockets.SocketException
            If ex.SocketErrorCode = Net.Sockets.SocketError.ConnectionAborted Or ex.SocketErrorCode = Net.Sockets.SocketError.ConnectionRefused Or ex.SocketErrorCode = Net.Sockets.SocketError.ConnectionReset Then
                TCP_Perform_Connection_Close()
            Else
                TCP_Perform_Connection_Close()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Variant of WriteAsyncData2 that waits MBTimeOutVar × 1000 microseconds, that is MBTimeOutVar
    ''' milliseconds, does not clear the buffer before reading, and on any exception only
    ''' disconnects the socket without stopping polling or changing ConnectStatus.
    ''' </summary>
    Public Sub WriteAsyncData_RainbowScada(ByVal id As UInt16, ByVal write_data() As Byte)
        If Not (MBTcpAsyc Is Nothing) Then
            If Not (MBTcpAsyc.Connected = True) Then
                MbAsyncTcpDisConnect()
                MbAsyncTcpConnect(MBTcpAddrStr, MBTcpPortNo)
            End If
            If Not (MBTcpAsyc Is Nothing) AndAlso MBTcpAsyc.Connected = True Then
                Try
                    ' use the ipsocket object to send data
                    MBTcpAsyc.Send(write_data, 0, write_data.Length, SocketFlags.None)
                    'SYNC
                    Dim ReceiveList As New ArrayList
                    ReceiveList.Add(MBTcpAsyc)
                    Net.Sockets.Socket.Select(ReceiveList, Nothing, Nothing, MBTimeOutVar * 1000) 'micro
                    If ReceiveList.Count > 0 Then
                        MBTcpAsyc.Receive(MBTcpAsycBuffer, 0, MBTcpAsycBuffer.Length, SocketFlags.None)
                        TCPPackage_Recieved()
                    End If
                Catch ex As Exception
                    MbAsyncTcpDisConnect()
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks a checksum that spans two consecutive TCP replies. A reply whose bytes 9 and 10 are
    ''' both &amp;HAA is the first half: bytes 11 and 12 give the expected value and the next 124
    ''' bytes are stored. Any other reply is the second half: 128 bytes go to CrcTcpArr from index
    ''' 124, and the 252 bytes are checked after pair swapping, by 16-bit sum for function 3 or by
    ''' CheckCRC32 for &amp;H43. Returns False only on a mismatch, after clearing the stored data.
    ''' </summary>
    Public Function CrcCntrl(ByVal ReceiveBuf() As Byte) As Boolean
        Dim crcResult As Boolean = True

        If (ReceiveBuf(9) = &HAA) And (ReceiveBuf(10) = &HAA) Then
            CrcTcpTmpVal = ReceiveBuf(11)
            CrcTcpTmpVal <<= 8
            CrcTcpTmpVal = CrcTcpTmpVal Or ReceiveBuf(12)
            For i As Integer = 0 To 123
                CrcTcpArr(i) = ReceiveBuf(i + 13)
            Next
        Else
            For i As Integer = 0 To 127
                CrcTcpArr(124 + i) = ReceiveBuf(i + 9)
            Next

            Select Case ReceiveBuf(7)
                Case &H3
                    If CrcTcpTmpVal <> CheckSum(TurnEndian(CrcTcpArr)) Then
                        Array.Clear(CrcTcpArr, 0, CrcTcpArr.Length)
                        CrcTcpTmpVal = 0
                        Return False
                    End If
                Case &H43
                    ' CheckCRC32 returns only the low 16 bits, so it is compared with the same
                    ' 16-bit expected value as the sum.
                    If CrcTcpTmpVal <> CheckCRC32(TurnEndian(CrcTcpArr), CType(CrcTcpArr.Length, UInt32), 0) Then
                        Array.Clear(CrcTcpArr, 0, CrcTcpArr.Length)
                        CrcTcpTmpVal = 0
                        Return False
                    End If
            End Select
        End If

        Return crcResult
    End Function

    ''' <summary>
    ''' Returns a new 252-byte array with each byte pair swapped: 12 34 56 78 becomes 34 12 78 56.
    ''' It reads arr(0) to arr(251), so arr needs at least 252 elements.
    ''' </summary>
    Public Function TurnEndian(arr() As Byte) As Byte()
        Dim tmpArr(251) As Byte
        Dim tmpCrc, crc As UInt32
        crc = 0
        tmpCrc = 0

        ' Each odd input byte goes to the even slot just before it.
        For i As Integer = 1 To 251 Step 2
            tmpArr(i - 1) = arr(i)
        Next

        ' Each even input byte goes to the odd slot just after it.
        For i As Integer = 0 To 250 Step 2
            tmpArr(i + 1) = arr(i)
        Next


        Return tmpArr
    End Function

    ''' <summary>
    ''' Adds bytes 0 to 251 into 16 bits. The largest possible sum, 252 × 255 = 64260, stays below
    ''' 65536, so the UInt16 cannot overflow.
    ''' </summary>
    Public Function CheckSum(arr() As Byte) As UInt16
        Dim checksumVal As UInt16 = 0

        For i As Integer = 0 To 251
            checksumVal += arr(i)
        Next

        Return checksumVal
    End Function

    ''' <summary>
    ''' Sums the first 128 bytes into 16 bits and returns them high byte first, as CrcCntrl reads
    ''' an expected value. 128 bytes of 1 give 00 80.
    ''' </summary>
    Public Function CheckSumWrite(arr() As Byte) As Byte()

        Dim checkVal(1) As Byte
        Dim checksumvalue As UInt32 = 0

        For i As Integer = 0 To 127
            checksumvalue = checksumvalue + arr(i)
        Next

        ' The sum is at most 128 × 255 = 32640, so shifting right by 8 leaves at most 127, which
        ' fits the Byte.
        checkVal(0) = checksumvalue >> 8
        checkVal(1) = checksumvalue And &HFF

        Return checkVal

    End Function

    ''' <summary>
    ''' Bitwise CRC with the polynomial &amp;H4C11DB7 known from CRC-32, starting from 0 with no
    ''' final inversion and feeding each byte least significant bit first. Whenever ArrLength is
    ''' non-zero the loop covers indices 0 to 251, so Arr must have 252 elements; only the low 16
    ''' bits are returned.
    ''' </summary>
    Public Function CheckCRC32(ByVal Arr() As Byte, ByVal ArrLength As UInt32, ByVal PiCrc As UInt32) As UInt32
        Dim CrcVal As UInt32 = 0
        Dim i As UInt32
        Dim j As UInt32
        Dim Data As UInt32
        Dim c As UInt32
        If (ArrLength <= 0) Then
            CrcVal = 0
        Else
            i = 0
            Do
                Data = Arr(i)
                j = 0
                Do
                    ' c holds the bit shifted out of the top; combined with the next data bit it
                    ' decides whether the polynomial is applied, as in a shift-register CRC.
                    c = CrcVal >> 31
                    CrcVal <<= 1
                    If Data And &H1 Then
                        c = c Xor &H1
                    End If
                    If c And &H1 Then
                        CrcVal = CrcVal Xor &H4C11DB7
                    End If

                    Data >>= 1
                    j += 1
                Loop While (j <= 7)

                i += 1
            Loop While (i <= 251)

            ' Shifting left then right by 16 clears the high half: &H12345678 becomes &H5678.
            CrcVal <<= 16
            CrcVal >>= 16
        End If
        Return CrcVal
    End Function

    ''' <summary>
    ''' Parses a reply read by WriteAsyncData2 or WriteAsyncData_RainbowScada into MBRxBuf,
    ''' MBDataStatus and MBHandFunction, and logs it. Only a reply whose transaction id equals
    ''' MBTcpFncId and whose unit id equals MBSlvAddrVar is used. TimeOutFlag is set at the end of
    ''' every call, matched or not, so the sender's wait stops and the attempt's result comes from
    ''' MBDataStatus.
    ''' </summary>
    Public Sub TCPPackage_Recieved()
        Dim retId As Integer
        Dim logBuf(256) As Byte

        retId = ((MBTcpAsycBuffer(0) * 256) And &HFF00) + MBTcpAsycBuffer(1)
        If (MBTcpFncId = CType(retId, Int16)) And (MBSlvAddrVar = MBTcpAsycBuffer(6)) Then
            ' Total reply size: the header's length field counts from the unit id on, so the six
            ' header bytes are added. A 14-word read has length 3 + 28 = 31, giving 37.
            RxBytCntr = MBTcpAsycBuffer(5) + 6
            Dim crcHiByte As Byte
            Dim crcLoByte As Byte
            Dim devTypeVal As UInt16
            Dim swVersionVal As Double
            Select Case MBTcpAsycBuffer(7)
                Case &H3
                    Array.Copy(MBTcpAsycBuffer, 9, MBRxBuf, 6, BoundedCopyLength(MBTcpAsycBuffer(8), MBRxBuf, 6))
                    MBHandFunction.MBFuncErrValue = &H3
                    MBDataStatus = 1
                    Array.Copy(MBTcpAsycBuffer, 6, logBuf, 0, BoundedCopyLength(MBTcpAsycBuffer(8) + 3, logBuf, 0))
                    CreateLogFile(MBRxBuf, "CRC OK", DateTime.Now)
                    CreateLogFile(logBuf, "RxBuf", DateTime.Now)
                    MBHandFunction.MBFuncErrValue = &H3
                    MBDataStatus = 1
                    ' A complete read reply is 9 bytes plus two per word: 14 words give 37,
                    ' matching the count above; any other size marks the reply with status 2.
                    If RxBytCntr <> (MBWordOfBlckVar * 2 + 9) Then
                        MBDataStatus = 2
                    End If
                Case &H43
                    ' For &H43 the last two data bytes are taken as check bytes: a byte count of
                    ' 30 puts them at buffer indices 37 and 38. They overwrite MBRxBuf(2) and
                    ' MBRxBuf(3), and the reply is then reported as function 3.
                    crcHiByte = MBTcpAsycBuffer(9 + (MBTcpAsycBuffer(8) - 2))
                    crcLoByte = MBTcpAsycBuffer(9 + (MBTcpAsycBuffer(8) - 2) + 1)
                    Array.Copy(MBTcpAsycBuffer, 9, MBRxBuf, 6, BoundedCopyLength(MBTcpAsycBuffer(8), MBRxBuf, 6))
                    MBRxBuf(2) = crcHiByte
                    MBRxBuf(3) = crcLoByte
                    MBHandFunction.MBFuncErrValue = &H3
                    MBDataStatus = 1
                    devTypeVal = DevTypInfo(0)
                    swVersionVal = CDbl(Hex(SWVersion)) / 10
                    Array.Copy(MBTcpAsycBuffer, 6, logBuf, 0, BoundedCopyLength(MBTcpAsycBuffer(8) + 3, logBuf, 0))
                    CreateLogFile(MBRxBuf, "CRC OK", DateTime.Now)
                    CreateLogFile(logBuf, "RxBuf", DateTime.Now)
                    MBHandFunction.MBFuncErrValue = &H3
                    MBDataStatus = 1
                    If RxBytCntr <> (MBWordOfBlckVar * 2 + 9) Then
                        MBDataStatus = 2
                    End If
                Case &H6
                    MBHandFunction.MBFuncErrValue = &H6
                    MBDataStatus = 1
                    ' The echo, unit id to value, goes to MBRxBuf(0) to (5) as the RTU parser stores it.
                    Array.Copy(MBTcpAsycBuffer, 6, MBRxBuf, 0, 6)
                    Array.Copy(MBTcpAsycBuffer, 6, logBuf, 0, 256)
                    CreateLogFile(MBRxBuf, "CRC OK", DateTime.Now)
                    CreateLogFile(logBuf, "RxBuf", DateTime.Now)
                Case &H10
                    ' The header length tells the reply shape: 6 means unit id, function, address
                    ' and quantity, recorded as success &H10; 3 or &H90 is recorded as &H5, which
                    ' Glb_WriteMultiRegOnce reports as status 9. Any other length leaves
                    ' MBDataStatus at 0.
                    If MBTcpAsycBuffer(5) = 6 Then
                        MBHandFunction.MBFuncErrValue = &H10
                        MBDataStatus = 1
                        Array.Copy(MBTcpAsycBuffer, 6, logBuf, 0, 256)
                        CreateLogFile(MBRxBuf, "CRC OK", DateTime.Now)
                        CreateLogFile(logBuf, "RxBuf", DateTime.Now)
                    ElseIf MBTcpAsycBuffer(5) = 3 Then
                        MBHandFunction.MBFuncErrValue = &H5
                        MBDataStatus = 1
                        Array.Copy(MBTcpAsycBuffer, 6, logBuf, 0, 256)
                        CreateLogFile(MBRxBuf, "CRC OK", DateTime.Now)
                        CreateLogFile(logBuf, "RxBuf", DateTime.Now)
                    ElseIf MBTcpAsycBuffer(5) = &H90 Then
                        MBHandFunction.MBFuncErrValue = &H5
                        MBDataStatus = 1
                        Array.Copy(MBTcpAsycBuffer, 6, logBuf, 0, 256)
                        CreateLogFile(MBRxBuf, "CRC ERROR", DateTime.Now)
                        CreateLogFile(logBuf, "RxBuf", DateTime.Now)
                    End If
                ' Exception function code for a multiple-register write: length 6 is recorded as
                ' success &H10 and length 3 as &H5, status 9 for the caller; other lengths leave
                ' MBDataStatus at 0.
                Case &H90
                    If MBTcpAsycBuffer(5) = 6 Then
                        MBHandFunction.MBFuncErrValue = &H10
                        MBDataStatus = 1
                        Array.Copy(MBTcpAsycBuffer, 6, logBuf, 0, 256)
                        CreateLogFile(MBRxBuf, "CRC OK", DateTime.Now)
                        CreateLogFile(logBuf, "RxBuf", DateTime.Now)
                    ElseIf MBTcpAsycBuffer(5) = 3 Then
                        MBHandFunction.MBFuncErrValue = &H5
                        MBDataStatus = 1
                        Array.Copy(MBTcpAsycBuffer, 6, logBuf, 0, 256)
                        CreateLogFile(MBRxBuf, "CRC ERROR", DateTime.Now)
                        CreateLogFile(logBuf, "RxBuf", DateTime.Now)
                    End If
                ' Exception replies: byte 8 is the Modbus exception code, later turned into text
                ' by MBErrCodeStr.
                Case &H83
                    MBHandFunction.MBFuncErrValue = &H83
                    MBDataStatus = 1
                    MBHandFunction.MBFuncErrCode = MBTcpAsycBuffer(8)
                Case &H86
                    MBHandFunction.MBFuncErrCode = MBTcpAsycBuffer(8)
                    MBHandFunction.MBFuncErrValue = &H86
                    MBDataStatus = 1
                Case Else
                    MBDataStatus = 2
            End Select
        End If
        TimeOutFlag = True
    End Sub

    ''' <summary>
    ''' Stops the polling timer, clears the abort flag, closes the non-blocking socket and marks the
    ''' link down; the next attempt then reports status 0 until ConnectDevice succeeds again.
    ''' </summary>
    Private Sub TCP_Perform_Connection_Close()
        If PollingTimer.Enabled Then
            PollingTimer.Stop()
            PollingTimer.Enabled = False
        End If

        FastRqstRspns = False
        MbAsyncTcpDisConnect()
        ConnectStatus = False
    End Sub

    ''' <summary>
    ''' The MBErrCode name of a Modbus exception code, or the code's number past the named ones.
    ''' </summary>
    Private Function MBErrCodeStr(ByVal errCode As Byte) As String
        ' MBErrCode has five entries, so codes 0 to 4 map to names: 2 gives ILLEGAL DATA ADDRESS
        ' while 6 gives "6".
        Return If(errCode < MBErrCode.Length, MBErrCode(errCode), CStr(errCode))
    End Function

    ''' <summary>
    ''' Count capped by the room left in dest after destIndex and never below 0. Count 255 into a
    ''' 257-byte buffer at index 6 gives 251; a destIndex past the end gives 0.
    ''' </summary>
    Private Function BoundedCopyLength(ByVal count As Integer, ByVal dest() As Byte, ByVal destIndex As Integer) As Integer
        Return Math.Max(0, Math.Min(count, dest.Length - destIndex))
    End Function


    ''' <summary>
    ''' Builds the request for RqstTyp into MBTxBuf, logs it, sends it over the link named by
    ''' ConnectionDataPack.ConnectionType and waits. Returns False only for an unknown request type
    ''' or a failed serial write, and True otherwise, also when FastRqstRspns ends a wait early. The
    ''' Glb_*Once callers then wait again on MBDataStatus, so this wait and theirs run one after the
    ''' other.
    ''' </summary>
    Private Function Glb_SendRequet(ByVal RqstTyp As Byte) As Boolean
        ' A fixed 10 ms gap before every request keeps back-to-back frames apart.
        Thread.Sleep(10)
        Dim wlength As Byte = 0
        Dim wtim As Integer = 0

        If RqstTyp = RqstTypRdHldReg Then
            FuncCode = "ModBus"
            wlength = MBHandFunction.MBReadHoldingRegister(MBSlvAddrVar, MBDtAddrVar, MBWordOfBlckVar, MBTxBuf)

            CreateLogFile(MBTxBuf, "TxBuf", DateTime.Now)

        ElseIf RqstTyp = RqstTypWrMulReg Then
            FuncCode = "ModBus"
            wlength = MBHandFunction.MBWriteMultipleRegister(MBSlvAddrVar, MBDtAddrVar, MBWordOfBlckVar, MBTxBuf, MBWrRegBuf, MBWrRegOffset)
            ' wtim is set only for writes, so only USB writes wait for MBUsbPcktDly below; USB
            ' reads rely on the caller's wait.
            wtim = MBUsbPcktDly

            CreateLogFile(MBTxBuf, "TxBuf", DateTime.Now)


        ElseIf RqstTyp = RqstTypWrSingReg Then
            FuncCode = "ModBus"
            wlength = MBHandFunction.MBWriteSingleRegister(MBSlvAddrVar, MBDtAddrVar, MBRegisterDataVar, MBTxBuf)
            wtim = MBUsbPcktDly

            CreateLogFile(MBTxBuf, "TxBuf", DateTime.Now)


        ElseIf RqstTyp = RqstTypRdHldRegDaltero Then
            RequestType = RqstTypRdHldRegDaltero
            wlength = MBHandFunction.MBReadHoldingRegisterDaltero(MBSlvAddrVar, MBDtAddrVar, MBWordOfBlckVar, MBTxBuf)
            FuncCode = "ModBusDaltero"

            CreateLogFile(MBTxBuf, "TxBuf", DateTime.Now)

        Else
            Return False
        End If

        ' Stale bytes in both directions are discarded first so the parser starts on this reply's
        ' first byte.
        If (ConnectionDataPack.ConnectionType = ConnectionTypes.SERIAL) Then
            MBRequestCnt = MBRequestCnt + 1

            RxBytCntr = 0
            TxBytCntr = 0

            ' A write may block at most 5000 ms; the timeout goes back to infinite afterwards.
            MBSerPort.WriteTimeout = WrTimeOut
            Try
                MBSerPort.DiscardInBuffer()
                MBSerPort.DiscardOutBuffer()
                MBSerPort.Write(MBTxBuf, 0, wlength)
                TxBytCntr = wlength
            Catch ex As Exception
                StateLabel.Text = ex.Message
                Return False
            End Try

            MBSerPort.WriteTimeout = InfinityTimeOut

            ' Expected reply time is one character time for each of 2 × words + 6 bytes. At 2 ms
            ' per character a 64-word read gives 2 × 134 = 268 ms, and the timer runs 278 ms.
            AllRcvByteTime = (OneByteTime * ((MBWordOfBlckVar * 2) + 6))

            Tmr_TimeOut.Interval = AllRcvByteTime + 10
            TimeOutFlag = False
            Tmr_TimeOut.Enabled = True

            While (TimeOutFlag = False And AllLoopEnable = True)
                Application.DoEvents()
                Thread.Sleep(2)


                ' An abort request returns True at once; the caller's own loop then sees
                ' FastRqstRspns and returns its abort value.
                If (FastRqstRspns) Then
                    Return True
                End If
            End While

        ElseIf (ConnectionDataPack.ConnectionType = ConnectionTypes.TCPIP) Then

            If (RqstTyp = RqstTypWrMulReg) Or (RqstTyp = RqstTypWrSingReg) Then
                Tmr_TimeOut.Interval = MBTimeOutVar * 5
            Else
                Tmr_TimeOut.Interval = MBTimeOutVar
            End If

            ' Whichever branch ran above, the timer runs for MBTimeOutVar milliseconds.
            Tmr_TimeOut.Interval = MBTimeOutVar
            TimeOutFlag = False
            RxBytCntr = 0
            TxBytCntr = 0
            MBHandFunction.MBFuncErrValue = 0
            MBDataStatus = 0

            ' The transaction id is the request type byte, so TCPPackage_Recieved accepts only a
            ' reply carrying that id. WriteAsyncData2 blocks until the reply or its own timeout,
            ' and a parsed reply already sets TimeOutFlag, so the loop below usually exits at
            ' once.
            WriteAsyncData2(RqstTyp, CreateMbTcpHeader(RqstTyp, MBTxBuf, wlength))
            Tmr_TimeOut.Enabled = True

            While (TimeOutFlag = False And AllLoopEnable = True)
                Application.DoEvents()
                Thread.Sleep(2)

                If (FastRqstRspns) Then
                    Return True
                End If

            End While


        ElseIf (ConnectionDataPack.ConnectionType = ConnectionTypes.SCADA) Then


            ' SCADA links take the same Modbus TCP path as TCP/IP.
            If (RqstTyp = RqstTypWrMulReg) Or (RqstTyp = RqstTypWrSingReg) Then
                Tmr_TimeOut.Interval = MBTimeOutVar * 5
            Else
                Tmr_TimeOut.Interval = MBTimeOutVar
            End If

            Tmr_TimeOut.Interval = MBTimeOutVar

            TimeOutFlag = False
            RxBytCntr = 0
            TxBytCntr = 0
            MBHandFunction.MBFuncErrValue = 0
            MBDataStatus = 0

            WriteAsyncData2(RqstTyp, CreateMbTcpHeader(RqstTyp, MBTxBuf, wlength))
            Tmr_TimeOut.Enabled = True

            While (TimeOutFlag = False And AllLoopEnable = True)
                Application.DoEvents()
                Thread.Sleep(2)

                If (FastRqstRspns) Then
                    Return True
                End If

            End While


        ElseIf (ConnectionDataPack.ConnectionType = ConnectionTypes.USB) Then
            GlobalModbusRequestedLength = (MBWordOfBlckVar * 2) '14Byte için 28 sayısını bulmak için

            Try
                ' Looks the device up again if an earlier failure cleared myDeviceDetected.
                If (myDeviceDetected = False) Then
                    myDeviceDetected = FindTheHid()
                End If

                RxBytCntr = 0
                TxBytCntr = 0
                If (myDeviceDetected = True) Then


                    ' Returns as soon as the report is sent; the reply is decoded later on a
                    ' worker thread by GetInputReportData.
                    ExchangeInputAndOutputReports(wlength)
                End If

            Catch ex As Exception
                StateLabel.Text = ex.Message

            End Try


            If wtim > 0 Then
                Tmr_TimeOut.Interval = wtim
                TimeOutFlag = False
                Tmr_TimeOut.Enabled = True
                ' Also ends as soon as a reply has been decoded, so a quick echo does not wait out
                ' the whole delay.
                While (TimeOutFlag = False And MBDataStatus = 0 And AllLoopEnable = True)
                    Application.DoEvents()
                    Thread.Sleep(2)
                    If (FastRqstRspns) Then
                        Return True
                    End If
                End While
            End If
        End If

        Return True
    End Function



    ''' <summary>
    ''' Sets the Tx and Rx status images from a TxRxLedSts value; a value outside the enum turns
    ''' both off.
    ''' </summary>
    Private Sub Glb_SetTxRxLed(ByVal TxRxSts As Integer)
        Select Case TxRxSts
            Case TxRxLedSts.TxOff
                StateLedTx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOff)
            Case TxRxLedSts.TxOn
                StateLedTx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOn)
            Case TxRxLedSts.RxOff
                StateLedRx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOff)
            Case TxRxLedSts.RxOn
                StateLedRx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOn)
            Case TxRxLedSts.TxOffRxOff
                StateLedTx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOff)
                StateLedRx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOff)
            Case TxRxLedSts.TxOnRxOff
                StateLedTx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOn)
                StateLedRx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOff)
            Case TxRxLedSts.TxOffRxOn
                StateLedTx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOff)
                StateLedRx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOn)
            Case TxRxLedSts.TxOnRxOn
                StateLedTx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOn)
                StateLedRx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOn)
            Case Else
                StateLedTx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOff)
                StateLedRx.BackgroundImage = PrgStsLedImg(PrgLedSts.GrnOff)
        End Select
    End Sub


    ''' <summary>
    ''' Reads MBNumOfBlckVar blocks of MBWordOfBlckVar registers from MBDtAddrVar into MBRdRegBuf,
    ''' with up to MBRqstRptVar attempts per block. Returns 1 when every block succeeded, or at the
    ''' first failing block 0 not connected, 2 exception reply, 3 no reply, 7 checksum error, 255
    ''' send or connection error, 4 anything else; &amp;HFA on abort. MBDtAddrVar is left at the
    ''' last block's address and, on USB, size and count keep the split values.
    ''' </summary>
    Public Function Glb_ReadHoldingRegister() As Byte 'Try Use Array In Void For Get Data
        Dim j As Integer = 0
        ' Returned unchanged only when the block loop runs zero times, with MBNumOfBlckVar 0.
        Dim tmpvar As Byte = 5
        Dim tRegDtAddrs As UInt16 = 0
        Dim tVal As Byte = 0                     'RqstRpts u Döngü Sayısı Kadar Tekrar Edilicekse
        Dim statusgs As Byte                    'ReadHoldingReg Fonksiyonundaki Sonucu Tutulacak
        Dim MBRqstRpts As Byte = MBRqstRptVar   'Girilen Tekrar Sayısını Tutar
        statusgs = 0
        Dim _success As Boolean = True
        Dim strmessage As String = ""
        ' Size of the final block; stays the full size unless the USB split leaves a remainder.
        Dim LastBlckWords As Byte = MBWordOfBlckVar
        FailCount = 0
        Dim usbconchk As Boolean = False

        RxBytCntr = 0
        TxBytCntr = 0

        If (ConnectionDataPack.ConnectionType = ConnectionTypes.USB) Then
            ' USB reads carry at most UsbMaxRdDataSize words per block, so larger reads are
            ' resliced: 64 words in one block become 28, 28 and a last block of 8.
            Dim TotalWords As Integer = MBWordOfBlckVar * MBNumOfBlckVar
            If (TotalWords > UsbMaxRdDataSize) Then
                MBWordOfBlckVar = UsbMaxRdDataSize
                LastBlckWords = UsbMaxRdDataSize
                MBNumOfBlckVar = CType(TotalWords \ UsbMaxRdDataSize, Byte)
                If ((TotalWords Mod UsbMaxRdDataSize) > 0) Then
                    LastBlckWords = CType(TotalWords Mod UsbMaxRdDataSize And &HFF, Byte)
                    MBNumOfBlckVar += 1
                End If
            End If
        End If

        MBRdRegBufIx = 0
        Array.Clear(MBRdRegBuf, 0, MBRdRegBuf.Length)

        tRegDtAddrs = MBDtAddrVar

        For j = 1 To MBNumOfBlckVar
            If FastRqstRspns = True Then
                Return FastRqstRspnsRtnVal
            End If
            ' Block j starts j − 1 full blocks after the first address: 10240 with 28-word blocks
            ' gives 10240, 10268, 10296. The smaller last block size is applied after this, so its
            ' address stays right.
            MBDtAddrVar = tRegDtAddrs + ((j - 1) * MBWordOfBlckVar)

            MBRqstRpts = MBRqstRptVar
            _success = True
            tVal = 0
            RxBytCntr = 0
            TxBytCntr = 0
            strmessage = ""
            StateLabel.Text = strmessage
            usbconchk = False

            If ((j = MBNumOfBlckVar) And (MBNumOfBlckVar > 1) And (ConnectionDataPack.ConnectionType = ConnectionTypes.USB)) Then
                MBWordOfBlckVar = LastBlckWords
            End If

            ' PrgrsBarCnt is shared and never reset here; the bar moves only while the count stays
            ' below Maximum.
            If (StateProgress.Visible = True) Then
                PrgrsBarCnt = PrgrsBarCnt + 1
                If (PrgrsBarCnt < StateProgress.Maximum) Then
                    StateProgress.Value = PrgrsBarCnt
                End If
            End If

            Dim DtbfDt As DateTime = DateAndTime.Now
            Dim DtbfTm As TimeSpan = DtbfDt.TimeOfDay
            Dim msbefore As Double = DtbfTm.TotalMilliseconds

            Dim TempRqstRptCnt As Byte = MBRqstRpts    'RqstRpts u Limitini Tutar Sonra Her Halukarda Geri Yuükleyecek
            ' Statuses 1, 2 and 255 end the retries; 0, 3, 4 and 7 try again until the count runs
            ' out. With MBRqstRptVar 5 a silent device is asked five times, and on USB once more
            ' after a reconnect.
            While (MBRqstRpts <> 0) And (_success = True) And AllLoopEnable = True  'RqstRpta Rakami Halaý Sıfırdan Buyukse Ve Succes De 1 Ise
                If FastRqstRspns = True Then
                    Return FastRqstRspnsRtnVal
                End If
                statusgs = Glb_ReadHoldingRegOnce()

                Application.DoEvents()
                Thread.Sleep(2)     'Pool Time

                MBRqstRpts = MBRqstRpts - 1
                tVal = tVal + 1

                ' On a USB HID link, when the last attempt ends without a reply, the link is closed,
                ' reopened 100 ms later and granted one more attempt, once per block. If no device
                ' is found, ConnectStatus stays False and that attempt returns 0.
                If (MBRqstRpts = 0) And (usbconchk = False) And ((statusgs = 0) Or (statusgs = 3) Or (statusgs = 4)) And (ConnectionDataPack.ConnectionType = ConnectionTypes.USB) Then
                    Call UsbClosing()
                    Thread.Sleep(100)
                    UsbConnect()
                    usbconchk = True
                    MBRqstRpts += 1
                End If

                If ((statusgs = 1) Or (statusgs = 2) Or (statusgs = 255)) Then
                    _success = False
                End If
            End While

            Dim DtafDt As DateTime = DateAndTime.Now
            Dim DtafTm As TimeSpan = DtafDt.TimeOfDay
            Dim msafter As Double = DtafTm.TotalMilliseconds
            Dim mstime As Double = msafter - msbefore
            Dim remims As Integer = CInt(mstime)
            ' Each block's duration in milliseconds, taken from the time of day, feeds the
            ' adaptive timeout on TCP/IP and SCADA links.
            If ConnectionDataPack.ConnectionType = ConnectionTypes.TCPIP Or ConnectionDataPack.ConnectionType = ConnectionTypes.SCADA Then

                CalculateTCP_Delay(remims)
            End If
            ' The last attempt's status decides the block: 1 stores the data and moves on,
            ' anything else returns at once and leaves earlier blocks in MBRdRegBuf.
            Select Case statusgs
                Case 0
                    strmessage = "Device Not Connected ! "
                    tmpvar = 0
                    myDeviceDetected = False
                    Return tmpvar
                Case 1
                    Inıt_Data(MBRdRegBuf)
                    strmessage = ""
                    tmpvar = 1
                Case 2
                    strmessage = "Modbus Error : " & MBErrCodeStr(MBHandFunction.MBFuncErrCode)
                    tmpvar = 2
                    CreateLogFile(MBTxBuf, "Modbus Error", DateTime.Now)
                    Return tmpvar

                Case 3
                    strmessage = "Device Not Responding ! "
                    tmpvar = 3
                    myDeviceDetected = False
                    ' On TCP/IP and USB links a lost reply also closes the TCP socket and sets
                    ' ConnectStatus False, so later calls report 0 until reconnected.
                    If ConnectionDataPack.ConnectionType = ConnectionTypes.TCPIP Or ConnectionDataPack.ConnectionType = ConnectionTypes.USB Then
                        TCP_Perform_Connection_Close()
                    End If
                    Return tmpvar

                Case 7
                    strmessage = "CheckSum Error!"
                    tmpvar = 7
                    myDeviceDetected = False

                    If ConnectionDataPack.ConnectionType = ConnectionTypes.TCPIP Or ConnectionDataPack.ConnectionType = ConnectionTypes.USB Then
                        TCP_Perform_Connection_Close()
                    End If

                    Return tmpvar
                Case 255
                    strmessage = "Connection Error ! "
                    tmpvar = 255
                    myDeviceDetected = False
                    CreateLogFile(MBTxBuf, "Connection Error ! ", DateTime.Now)
                    Return tmpvar
                Case Else
                    strmessage = ""
                    tmpvar = 4
                    Return tmpvar
            End Select
        Next
        Return tmpvar
    End Function

    ''' <summary>
    ''' One read attempt: clears the previous reply, sends the read type chosen by GetReadType and
    ''' waits up to MBTimeOutVar ms for MBDataStatus to change. Function 3 or &amp;H43 with status 1
    ''' gives 1, exception &amp;H83 gives 2, &amp;H41 gives 7, a timeout with no reply 3, anything
    ''' else 4; 0 when not connected and 255 when the send fails.
    ''' </summary>
    Private Function Glb_ReadHoldingRegOnce() As Byte
        Dim tmpvar As Byte = 0

        ClrMBVars() 'Clears All ModBus Variables
        If (ConnectStatus = True) Then 'If Com Port Is Open
            If (Glb_SendRequet(GetReadType()) = False) Then
                Return 255
            End If

            Tmr_TimeOut.Interval = MBTimeOutVar
            TimeOutFlag = False
            Tmr_TimeOut.Enabled = True

            While (TimeOutFlag = False And MBDataStatus = 0 And AllLoopEnable = True)
                Application.DoEvents()
                Thread.Sleep(2)
                If (FastRqstRspns) Then
                    Return FastRqstRspnsRtnVal
                End If
            End While

            If (MBHandFunction.MBFuncErrValue = &H3 And MBDataStatus = 1) Then
                tmpvar = 1                                          'Succesful
                MBOkCnt = MBOkCnt + 1
            ElseIf (MBHandFunction.MBFuncErrValue = &H43 And MBDataStatus = 1) Then
                tmpvar = 1                                          'Succesful
                MBOkCnt = MBOkCnt + 1
            ElseIf (MBHandFunction.MBFuncErrValue = &H83 And MBDataStatus = 1) Then
                tmpvar = 2                                          'Illegal Answer Recieved
            ElseIf (MBHandFunction.MBFuncErrValue = &H41 And MBDataStatus = 1) Then
                tmpvar = 7                                          'CheckSum Fail
            ElseIf (TimeOutFlag = True And MBDataStatus = 0) Then   'TimeOut Occurs
                tmpvar = 3
            Else
                tmpvar = 4

            End If

        Else
            tmpvar = 0
        End If
        ' Every result other than 1 and 2, including 0, counts as a failure and writes a TimeOut
        ' line to the log.
        If (tmpvar <> 1) And (tmpvar <> 2) Then
            FailCount = FailCount + 1
            CreateLogFile(MBTxBuf, "TimeOut", DateTime.Now)

        End If
        Return tmpvar
    End Function

    ''' <summary>
    ''' Writes MBNumOfBlckVar blocks from MBWrRegBuf starting at MBDtAddrVar, with retries per
    ''' block. On USB larger writes are resliced into UsbMaxWrDataSize words: 60 words become 26, 26
    ''' and 8. Statuses 0, 3, 9 and 255 return at once, while 2 and unknown results go on to the
    ''' next block, so the return value then reflects the last block written.
    ''' </summary>
    Public Function Glb_WriteMultiRegister() As Byte
        Dim j As Integer = 0
        Dim tmpvar As Byte = 5
        Dim tRegDtAddrs As UInt16 = 0
        Dim tVal As Byte = 0                     'RqstRpts u Döngü Sayısı Kadar Tekrar Edilicekse
        Dim statusgs As Byte                    'ReadHoldingReg Fonksiyonundaki Sonucu Tutulacak
        Dim MBRqstRpts As Byte = MBRqstRptVar   'Girilen Tekrar Sayısını Tutar
        statusgs = 0
        Dim _success As Boolean = True
        Dim strmessage As String = ""
        Dim LastBlckWords As Byte = MBWordOfBlckVar
        Dim usbconchk As Boolean = False

        RxBytCntr = 0
        TxBytCntr = 0

        If (ConnectionDataPack.ConnectionType = ConnectionTypes.USB) Then
            Dim TotalWords As Integer = MBWordOfBlckVar * MBNumOfBlckVar
            If (TotalWords > UsbMaxWrDataSize) Then
                MBWordOfBlckVar = UsbMaxWrDataSize
                LastBlckWords = UsbMaxWrDataSize
                MBNumOfBlckVar = CType(TotalWords \ UsbMaxWrDataSize, Byte)
                If ((TotalWords Mod UsbMaxWrDataSize) > 0) Then
                    LastBlckWords = CType(TotalWords Mod UsbMaxWrDataSize And &HFF, Byte)
                    MBNumOfBlckVar += 1
                End If
            End If
        End If

        tRegDtAddrs = MBDtAddrVar

        For j = 1 To MBNumOfBlckVar
            ' Computed before the last USB block shrinks MBWordOfBlckVar, so block 3 of 26-word
            ' blocks starts at offset 52 even when it holds only 8 words.
            MBWrRegOffset = (j - 1) * MBWordOfBlckVar
            MBDtAddrVar = tRegDtAddrs + MBWrRegOffset


            MBRqstRpts = MBRqstRptVar
            _success = True

            tVal = 0
            strmessage = ""
            usbconchk = False

            If ((j = MBNumOfBlckVar) And (MBNumOfBlckVar > 1)) And (ConnectionDataPack.ConnectionType = ConnectionTypes.USB) Then
                MBWordOfBlckVar = LastBlckWords
            End If

            If (StateProgress.Visible = True) Then
                PrgrsBarCnt = PrgrsBarCnt + 1
                If (PrgrsBarCnt < StateProgress.Maximum) Then
                    StateProgress.Value = PrgrsBarCnt
                End If
            End If


            Dim DtbfDt As DateTime = DateAndTime.Now
            Dim DtbfTm As TimeSpan = DtbfDt.TimeOfDay
            Dim msbefore As Double = DtbfTm.TotalMilliseconds

            While (MBRqstRpts <> 0) And (_success = True) And AllLoopEnable = True  'RqstRpta Rakami Halaý Sıfırdan Buyukse Ve Succes De 1 Ise

                statusgs = Glb_WriteMultiRegOnce()

                Application.DoEvents()
                Thread.Sleep(2)    'Bayr.Durma Tipik Bob.

                MBRqstRpts = MBRqstRpts - 1   'Bir Eksltip Geri Yolluyoruz
                tVal = tVal + 1

                ' Same single reconnect-and-retry on USB as in Glb_ReadHoldingRegister, once per
                ' block.
                If (MBRqstRpts = 0) And (usbconchk = False) And ((statusgs = 0) Or (statusgs = 3) Or (statusgs = 4)) And (ConnectionDataPack.ConnectionType = ConnectionTypes.USB) Then
                    Call UsbClosing()
                    Thread.Sleep(100)
                    UsbConnect()
                    usbconchk = True
                    MBRqstRpts += 1
                End If
                ' Statuses 1, 2 and 255 end the retries; 0, 3, 4 and 9 try again.
                If (statusgs = 1) Or (statusgs = 2) Or (statusgs = 255) Then
                    _success = False
                End If
            End While

            ' Set by GetInputReportData when a write echo names another start address. Subtracting
            ' 2, then the For step adding 1, resumes at the previous block, so that block and this
            ' one are written again; the first block is written again alone. Only a block whose
            ' echo was right clears cntIncorrectAddr.
            If (isIncorrectAddr = True) Then
                isIncorrectAddr = False
                j = Math.Max(j - 2, 0)
            ElseIf (statusgs = 1) Then
                cntIncorrectAddr = 0
            End If

            Dim DtafDt As DateTime = DateAndTime.Now
            Dim DtafTm As TimeSpan = DtafDt.TimeOfDay
            Dim msafter As Double = DtafTm.TotalMilliseconds
            Dim mstime As Double = msafter - msbefore
            Dim remims As Integer = CInt(mstime)

            ' Only TCP/IP links feed the adaptive timeout here; SCADA writes do not.
            If (ConnectionDataPack.ConnectionType = ConnectionTypes.TCPIP) Then
                CalculateTCP_Delay(remims)
            End If

            ' The fifth wrong echo ends the write as a connection error.
            If (cntIncorrectAddr = 5) Then
                tmpvar = 255
                statusgs = 255
                cntIncorrectAddr = 0
            End If

            ' Case 2 and Case Else fall through to the next block instead of returning.
            Select Case statusgs
                Case 0
                    strmessage = "Device Not Connected ! "
                    StateLabel.Text = strmessage
                    tmpvar = 0
                    myDeviceDetected = False
                    Return tmpvar
                Case 1
                    strmessage = ""
                    tmpvar = 1
                Case 2
                    strmessage = "Modbus Error : " & MBErrCodeStr(MBHandFunction.MBFuncErrCode)
                    CreateLogFile(MBTxBuf, "Modbus Error", DateTime.Now)
                    tmpvar = 2
                Case 3
                    strmessage = "Device Not Responding ! "
                    StateLabel.Text = strmessage
                    tmpvar = 3
                    myDeviceDetected = False
                    If ConnectionDataPack.ConnectionType = ConnectionTypes.TCPIP Or ConnectionDataPack.ConnectionType = ConnectionTypes.SCADA Then
                        TCP_Perform_Connection_Close()
                    End If
                    Return tmpvar
                Case 9
                    strmessage = "TCP/IP CRC Error"
                    tmpvar = 9
                    myDeviceDetected = False
                    CreateLogFile(MBTxBuf, "TCP/IP CRC Error", DateTime.Now)

                    If ConnectionDataPack.ConnectionType = ConnectionTypes.TCPIP Or ConnectionDataPack.ConnectionType = ConnectionTypes.SCADA Then
                        TCP_Perform_Connection_Close()
                    End If
                    Return tmpvar
                Case 255
                    strmessage = "Connection Error ! "
                    StateLabel.Text = strmessage
                    tmpvar = 255
                    myDeviceDetected = False
                    CreateLogFile(MBTxBuf, "Connection Error ! ", DateTime.Now)
                    Return tmpvar
                Case Else
                    strmessage = ""
                    tmpvar = 4
            End Select
        Next
        Return tmpvar
    End Function

    ''' <summary>
    ''' One write attempt. The request goes out before ConnectStatus is checked; afterwards &amp;H10
    ''' with status 1 gives 1, &amp;H90 gives 2, &amp;H5 gives 9, a timeout with no reply 3,
    ''' anything else 4, and 0 when not connected.
    ''' </summary>
    Private Function Glb_WriteMultiRegOnce() As Byte
        Dim tmpvar As Byte = 0
        ClrMBVars() 'Clears All ModBus Variables
        If (Glb_SendRequet(RqstTypWrMulReg) = False) Then
            Return 255
        End If
        Tmr_TimeOut.Interval = MBTimeOutVar
        TimeOutFlag = False
        Tmr_TimeOut.Enabled = True

        While (TimeOutFlag = False And MBDataStatus = 0 And AllLoopEnable = True)
            Application.DoEvents()
            Thread.Sleep(2)
        End While

        If (ConnectStatus = True) Then
            If (MBHandFunction.MBFuncErrValue = &H10 And MBDataStatus = 1) Then
                tmpvar = 1                                              'MBSuccesful
                MBOkCnt = MBOkCnt + 1
            ElseIf (MBHandFunction.MBFuncErrValue = &H90 And MBDataStatus = 1) Then
                tmpvar = 2                                              'Illegal Answer Recieved
            ElseIf (MBHandFunction.MBFuncErrValue = &H5 And MBDataStatus = 1) Then
                tmpvar = 9
            ElseIf (TimeOutFlag = True And MBDataStatus = 0) Then       'TimeOutOccurs
                tmpvar = 3
            Else
                tmpvar = 4
            End If
        Else
            tmpvar = 0
        End If

        If (tmpvar <> 1) And (tmpvar <> 2) Then
            FailCount = FailCount + 1

            CreateLogFile(MBTxBuf, "TimeOut", DateTime.Now)

        End If
        Return tmpvar
    End Function

    ''' <summary>
    ''' Writes MBRegisterDataVar to MBDtAddrVar with up to MBRqstRptVar attempts. Statuses 0, 1, 2
    ''' and 255 stop at once; 3 and 4 retry. On success the value the device echoed is stored in
    ''' MBSnglWrRtnData.
    ''' </summary>
    Public Function Glb_WriteSingleRegister() As Byte
        Dim tmpvar As Byte = 5
        Dim tVal As Byte
        Dim _success As Boolean
        Dim statusgs As Byte
        Dim strmessage As String
        Dim MBRqstRpts As Byte = MBRqstRptVar
        statusgs = 0
        _success = True
        tVal = 0
        RxBytCntr = 0
        TxBytCntr = 0
        strmessage = ""
        MBSnglWrRtnData = 0

        While (MBRqstRpts <> 0) And (_success = True) And AllLoopEnable = True
            statusgs = Glb_WriteSingleRegOnce()

            Application.DoEvents()
            Thread.Sleep(2)

            MBRqstRpts = MBRqstRpts - 1
            tVal = tVal + 1

            If (statusgs = 0) Or (statusgs = 1) Or (statusgs = 2) Or (statusgs = 255) Then
                _success = False
            End If
        End While

        Select Case statusgs
            Case 0
                strmessage = "Device Not Connected ! "
                tmpvar = 0
                Return tmpvar
            Case 1
                ' Echo bytes 4 and 5, high byte first: 00 2A give 42.
                MBSnglWrRtnData = ((MBRxBuf(4) * 256) And &HFF00) + (MBRxBuf(5) And &HFF)
                strmessage = ""
                tmpvar = 1
            Case 2
                strmessage = "Modbus Error : " & MBErrCodeStr(MBHandFunction.MBFuncErrCode)
                tmpvar = 2
            Case 3
                strmessage = "Device Not Responding ! "
                tmpvar = 3
                Return tmpvar
            Case 255
                strmessage = "Connection Error ! "
                tmpvar = 255
                Return tmpvar
            Case Else
                strmessage = ""
                tmpvar = 4
        End Select
        Return tmpvar
    End Function

    ''' <summary>
    ''' One single-register attempt: &amp;H6 with status 1 gives 1, the exception &amp;H86 gives 2,
    ''' a timeout with no reply 3, anything else 4, 0 when not connected and 255 when the send
    ''' fails.
    ''' </summary>
    Private Function Glb_WriteSingleRegOnce() As Byte
        Dim tmpvar As Byte = 0

        ClrMBVars() 'Clears All ModBus Variables
        If (ConnectStatus = True) Then
            If (Glb_SendRequet(RqstTypWrSingReg) = False) Then
                Return 255
            End If

            Tmr_TimeOut.Interval = MBTimeOutVar
            TimeOutFlag = False
            Tmr_TimeOut.Enabled = True

            While (TimeOutFlag = False And MBDataStatus = 0 And AllLoopEnable = True)
                Application.DoEvents()
                Thread.Sleep(2)
            End While

            If (MBHandFunction.MBFuncErrValue = &H6 And MBDataStatus = 1) Then
                tmpvar = 1                                              'MBSuccesful
                MBOkCnt = MBOkCnt + 1
            ElseIf (MBHandFunction.MBFuncErrValue = &H86 And MBDataStatus = 1) Then
                tmpvar = 2                                              'Illegal Answer Recieved
            ElseIf (TimeOutFlag = True And MBDataStatus = 0) Then       'TimeOutOccurs
                tmpvar = 3
            Else
                tmpvar = 4
            End If
        Else
            tmpvar = 0
        End If
        Return tmpvar
    End Function

    ''' <summary>
    ''' Picks the read request type from SWVersion. Its hexadecimal digits are read as a decimal
    ''' number and divided by 10: 98 is &amp;H62, read as 62, giving 6.2, which selects
    ''' RqstTypRdHldRegDaltero; 97 gives 6.1 and the standard read. Hex(15) is "F", which CDbl
    ''' cannot parse, so 15 is tested first. Any other version whose hex form has a letter throws,
    ''' and the function then returns the Byte default 0, for which Glb_SendRequet returns False.
    ''' </summary>
    Public Function GetReadType() As Byte
        Try
            If SWVersion = 15 Then
                Return RqstTypRdHldReg
            End If

            Dim swVersionVal As Double = CDbl(Hex(SWVersion)) / 10
            If swVersionVal >= 6.2 Then
                Return RqstTypRdHldRegDaltero
            End If

            Return RqstTypRdHldReg
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Same sequence as SendBootCommand: writes 1 to register 8200 over USB HID and waits
    ''' MBUsbPcktDly ms without checking a reply.
    ''' </summary>
    Public Function Glb_SendBootCommand() As Boolean

        Dim returnState As Boolean = True
        Dim wlength As Byte = 0

        ClrMBVars()
        If ConnectStatus = True Then
            MBRegisterDataVar = 1
            SetMBVars(8200, 1, 1)
            wlength = MBHandFunction.MBWriteSingleRegister(MBSlvAddrVar, MBDtAddrVar, MBRegisterDataVar, MBTxBuf)

            Try
                If myDeviceDetected = False Then
                    myDeviceDetected = FindTheHid()
                End If
                If myDeviceDetected = True Then
                    ExchangeInputAndOutputReports(wlength)
                End If
            Catch ex As Exception
                returnState = False
                MsgBox(ex.Message, MsgBoxStyle.Information, MsgBxPrgTitleStr)
                Throw
            End Try

            If MBUsbPcktDly > 0 Then
                Tmr_TimeOut.Interval = MBUsbPcktDly
                TimeOutFlag = False
                Tmr_TimeOut.Enabled = True
                While (TimeOutFlag = False And AllLoopEnable = True)
                    Application.DoEvents()
                    Thread.Sleep(2)
                End While
            End If

        Else
            returnState = False
        End If

        Return returnState
    End Function


    ''' <summary>
    ''' One byte step of the CRC-16 used by Modbus RTU: the byte is XORed into the low bits, then
    ''' eight times the value shifts right and, when the bit shifted out was 1, is XORed with
    ''' &amp;HA001. Feed bytes in order starting from &amp;HFFFF, passing each result back in.
    ''' </summary>
    Public Function CheckCRC1(ByVal Data As Byte, ByVal DataCRC As Integer) As Integer
        Dim DataAdd As Integer = DataCRC
        Dim TempVar As Byte
        Dim i As Byte
        DataAdd = DataAdd Xor Data
        For i = 0 To 7
            TempVar = CType(DataAdd And &H1, Byte)
            ' Integer division by 2 is the right shift; the mask keeps the result within 15 bits
            ' before the polynomial is applied.
            DataAdd = (DataAdd \ &H2) And &H7FFF
            If (TempVar = &H1) Then
                DataAdd = DataAdd Xor &HA001
            End If
        Next

        Return DataAdd
    End Function

    ''' <summary>
    ''' Completion callback for the HID read started in ExchangeInputAndOutputReports, running on a
    ''' thread-pool thread. EndInvoke returns the filled buffer, whose bytes from index 2 on go to
    ''' the parser until it reports a whole frame. A multiple-register write reply that echoes
    ''' another start address raises isIncorrectAddr and cntIncorrectAddr for
    ''' Glb_WriteMultiRegister. Any exception is discarded, which leaves MBDataStatus 0 and lets the
    ''' caller time out.
    ''' </summary>
    Private Sub GetInputReportData(ByVal ar As IAsyncResult)
        Dim readBuffer() As Byte = Nothing
        Dim success As Boolean
        Try
            Dim asyncDelegate As ReadInputReportDelegate = ar.AsyncState
            Dim tmpstring As String
            asyncDelegate.EndInvoke(myDeviceDetected, readBuffer, success, ar)
            If (ar.IsCompleted = True) And (success = True) Then
                tmpstring = ""
                Dim localIndex As Integer
                ' Index 2 skips the report id and length bytes, the same layout the output report
                ' uses.
                For localIndex = 2 To UBound(readBuffer)
                    tmpstring = tmpstring & String.Format("{0:X2} ", readBuffer(localIndex))
                    If readBuffer(3) = &H43 Then
                        ' A reply with function &H43 goes to the Daltero parser along with
                        ' readBuffer(4 + count − 1) and readBuffer(4 + count), the last two bytes
                        ' of a frame whose byte count is at index 4: count 30 gives indices 33 and
                        ' 34.
                        MBDataStatus = MBHandFunction.ModBusReceiveDataHandleDaltero(readBuffer(localIndex), MBRxBuf, MBSlvAddrVar, readBuffer(4 + readBuffer(4) - 1), readBuffer(4 + readBuffer(4)))
                    Else
                        MBDataStatus = MBHandFunction.ModBusReceiveDataHandle(readBuffer(localIndex), MBRxBuf, MBSlvAddrVar)
                    End If
                    If (MBDataStatus = 1) Then
                        Exit For
                    End If
                Next


                If Not ((MBRxBuf(254) = 0) And (MBRxBuf(255) = 0)) Then
                    CreateLogFile(MBRxBuf, "RxBuf", DateTime.Now)
                    ' The write reply holds the start address in MBRxBuf(2) and MBRxBuf(3), high
                    ' byte first; BytesToUshort takes them low then high, so 28 00 gives 10240 to
                    ' compare with MBDtAddrVar.
                    If (MBRxBuf(1) = &H10) And (MBDtAddrVar <> BytesToUshort(MBRxBuf(3), MBRxBuf(2))) Then
                        isIncorrectAddr = True
                        cntIncorrectAddr = cntIncorrectAddr + 1
                        CreateLogFile(MBRxBuf, "Incorrect Register Address", DateTime.Now)
                    End If
                End If

                ' After Exit For, localIndex is where the frame ended; if the loop ran through,
                ' For leaves it one past UBound.
                RxBytCntr = localIndex

                Exit Sub

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs the Modbus CRC-16 from &amp;HFFFF over arr(2) through arr(4 + arr(4)) and splits the
    ''' result into high and low bytes.
    ''' </summary>
    Private Sub CrcTest(ByVal arr() As Byte)
        Dim crcIsHi As Byte = 0
        Dim crcIsLo As Byte = 0
        Dim crc As Integer = &HFFFF
        Dim I As Integer

        For I = 2 To 4 + arr(4)
            crc = CheckCRC1(arr(I), crc)
        Next

        crcIsHi = CType(CType(crc \ 256, Byte) And &HFF, Byte)
        crcIsLo = CType(crc And &HFF, Byte)
    End Sub
    ''' <summary>
    ''' Runs the same CRC over four fixed bytes and splits the result into high and low bytes.
    ''' </summary>
    Private Sub CrcTest1()
        Dim crcIsHi As Byte = 0
        Dim crcIsLo As Byte = 0
        Dim crc As Integer = &HFFFF

        crc = CheckCRC1(&H23, crc)
        crc = CheckCRC1(&H2D, crc)
        crc = CheckCRC1(&HA, crc)
        crc = CheckCRC1(&H14, crc)

        crcIsHi = CType(CType(crc \ 256, Byte) And &HFF, Byte)
        crcIsLo = CType(crc And &HFF, Byte)

    End Sub
    ''' <summary>
    ''' Asks the HID driver how many input report buffers hidHandle has; any exception is ignored.
    ''' </summary>
    Private Sub GetInputReportBufferSize()
        Dim bufferSize As Int32
        Try
            HidUsbClass.GetNumberOfInputBuffers(hidHandle, bufferSize)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adjusts retries and timeout after each block. With TCP_Version_33 False they are fixed at 10
    ''' attempts and 5000 ms. Otherwise 5 attempts are used and delay joins a window of the last ten
    ''' block times; on TCP/IP or USB links MBTimeOutVar becomes three times the rounded mean. Times
    ''' 40 and 85 average 62.5, which CInt rounds to the even 62, giving 186 ms.
    ''' </summary>
    Public Sub CalculateTCP_Delay(ByVal delay As Int32)
        If TCP_Version_33 = False Then
            MBRqstRptVar = 10
            MBTimeOutVar = WrTimeOut
        Else
            MBRqstRptVar = 5
            Dim total As Integer = 0
            ' Window of ten: once full, the oldest entry is removed before the new one is added.
            If (TCPPackageTimingList.Count < 10) Then
                TCPPackageTimingList.Add(delay)
            Else
                TCPPackageTimingList.RemoveAt(0)
                TCPPackageTimingList.Add(delay)
            End If
            For Each deger As Integer In TCPPackageTimingList
                total = total + deger
            Next
            If ConnectionDataPack.ConnectionType = ConnectionTypes.TCPIP Or ConnectionDataPack.ConnectionType = ConnectionTypes.USB Then
                MBTimeOutVar = CInt(total / TCPPackageTimingList.Count) * 3 ' *2 yapabilirsm
            End If
        End If
    End Sub
#End Region

#Region "TCP_Asyncronous_Functions"

    ''' <summary>
    ''' Completion callback for BeginReceive in WriteAsyncData, running on an I/O thread. It parses
    ''' MBTcpAsycBuffer by the same rules as MbTcpRxDataHandle, but a reply with the wrong
    ''' transaction or unit id leaves MBDataStatus untouched, and TimeOutFlag is not set.
    ''' </summary>
    Public Sub AsyncReceive(ByVal result As System.IAsyncResult)
        If result.IsCompleted Then
            Dim retId As Integer
            retId = ((MBTcpAsycBuffer(0) * 256) And &HFF00) + MBTcpAsycBuffer(1)
            If (MBTcpFncId = CType(retId, Int16)) And (MBSlvAddrVar = MBTcpAsycBuffer(6)) Then
                RxBytCntr = MBTcpAsycBuffer(5) + 6
                Select Case MBTcpAsycBuffer(7)
                    Case &H3
                        Array.Copy(MBTcpAsycBuffer, 9, MBRxBuf, 6, BoundedCopyLength(MBTcpAsycBuffer(8), MBRxBuf, 6))
                        MBHandFunction.MBFuncErrValue = &H3
                        MBDataStatus = 1
                    Case &H6
                        MBHandFunction.MBFuncErrValue = &H6
                        MBDataStatus = 1
                        Array.Copy(MBTcpAsycBuffer, 6, MBRxBuf, 0, 6)
                    Case &H10
                        MBHandFunction.MBFuncErrValue = &H10
                        MBDataStatus = 1
                    Case &H83
                        MBHandFunction.MBFuncErrValue = &H83
                        MBDataStatus = 1
                        MBHandFunction.MBFuncErrCode = MBTcpAsycBuffer(8)
                    Case &H86
                        MBHandFunction.MBFuncErrCode = MBTcpAsycBuffer(8)
                        MBHandFunction.MBFuncErrValue = &H86
                        MBDataStatus = 1
                    Case &H90
                        MBHandFunction.MBFuncErrValue = &H90
                        MBDataStatus = 1
                        MBHandFunction.MBFuncErrCode = MBTcpAsycBuffer(8)
                    Case Else
                        MBDataStatus = 2
                End Select
            End If
        End If
    End Sub


    ''' <summary>
    ''' The state object is the byte count given to BeginSend, recorded as TxBytCntr.
    ''' </summary>
    Public Sub AsyncSend(ByVal result As System.IAsyncResult)
        If result.IsCompleted Then
            TxBytCntr = CType(result.AsyncState, Integer)
            TCP_SendState = True
        End If
    End Sub

#End Region

#Region "USBFunctions"

    ''' <summary>
    ''' Closes and clears the device, read and write handles, skipping any that are already Nothing.
    ''' Always returns True.
    ''' </summary>
    Public Function CloseTheHid() As Boolean
        If Not IsNothing(hidHandle) Then
            hidHandle.Close()
        End If
        hidHandle = Nothing

        If Not IsNothing(readHandle) Then
            readHandle.Close()
        End If
        readHandle = Nothing

        If Not IsNothing(writeHandle) Then
            writeHandle.Close()
        End If
        writeHandle = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Walks the HID interfaces, opening each with no access rights only to read its attributes,
    ''' and keeps the first whose vendor and product ids match. For that device it reads the
    ''' capabilities, then opens an overlapped read handle and a write handle by path. Returns
    ''' whether the device was found; any exception returns False.
    ''' </summary>
    Public Function FindTheHid() As Boolean
        Dim deviceFound As Boolean
        ' At most 128 interface paths are examined.
        Dim devicePathName(127) As String
        Dim hidGuid As System.Guid
        Dim memberIndex As Integer
        Dim myProductID As Integer = &HFE61
        Dim myVendorID As Integer = &H4D8
        Dim success As Boolean

        Try
            myDeviceDetected = False

            HidUsbClass.HidD_GetHidGuid(hidGuid)

            deviceFound = HidUsbClass.FindDeviceFromGuid(hidGuid, devicePathName)

            If deviceFound Then
                memberIndex = 0
                Do
                    ' Access 0 allows attribute queries without read or write access; share mode 3
                    ' lets other handles read and write, and disposition 3 opens only an existing
                    ' device.
                    hidHandle = HidUsbClass.CreateFile(devicePathName(memberIndex), 0, 3, IntPtr.Zero, 3, 0, 0)

                    If Not hidHandle.IsInvalid Then
                        Dim hidAttributes As New HidUsbClass.HIDD_ATTRIBUTES
                        hidAttributes.Size = Marshal.SizeOf(hidAttributes)
                        success = HidUsbClass.HidD_GetAttributes(hidHandle, hidAttributes)

                        If success Then
                            If (hidAttributes.VendorID = myVendorID) And (hidAttributes.ProductID = myProductID) Then
                                myDeviceDetected = True
                                myDevicePathName = devicePathName(memberIndex)
                            Else
                                myDeviceDetected = False
                                hidHandle.Close()
                            End If
                        Else
                            myDeviceDetected = False
                            hidHandle.Close()
                        End If
                    End If

                    memberIndex = memberIndex + 1
                Loop Until (myDeviceDetected Or (memberIndex = devicePathName.Length))
            End If

            If myDeviceDetected Then
                MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)

                ' success still holds the attribute query result for the matched device, which is
                ' True at this point.
                If success Then
                    hidUsage = HidUsbClass.GetHidUsage(MyHid.Capabilities)

                    GetInputReportBufferSize()

                    ' &H80000000 requests read access and &H40000000 in the flags argument asks
                    ' for overlapped I/O; if this handle cannot be opened, exclusiveAccess is set
                    ' and no write handle is opened.
                    readHandle = HidUsbClass.CreateFile(myDevicePathName, &H80000000UI, 3, IntPtr.Zero, 3, &H40000000, 0)

                    If readHandle.IsInvalid Then
                        exclusiveAccess = True
                    Else
                        ' &H40000000 here is write access; the read queue is flushed so reports
                        ' already queued are not taken as replies.
                        writeHandle = HidUsbClass.CreateFile(myDevicePathName, &H40000000UI, 3, IntPtr.Zero, 3, 0, 0)
                        HidUsbClass.FlushQueue(readHandle)
                    End If
                End If
            End If

            Return myDeviceDetected
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the first wlength bytes of MBTxBuf as one output report (report ID 0, then wlength,
    ''' then the frame from index 2) and starts reading the reply report, which GetInputReportData
    ''' decodes when it arrives. A report that is not accepted starts no read, so the caller times
    ''' out.
    ''' </summary>
    Public Sub ExchangeInputAndOutputReports(ByVal wlength As Byte)
        ' Report sizes come from the device capabilities; the frame must fit after the two header
        ' bytes, so wlength may be at most OutputReportByteLength − 2, or Array.Copy throws.
        Dim outputReportBuffer(MyHid.Capabilities.OutputReportByteLength - 1) As Byte
        Dim inputReportBuffer(MyHid.Capabilities.InputReportByteLength - 1) As Byte

        outputReportBuffer(0) = 0
        outputReportBuffer(1) = wlength
        Array.Copy(MBTxBuf, 0, outputReportBuffer, 2, wlength)

        If HidUsbClass.HidD_SetOutputReport(hidHandle, outputReportBuffer, outputReportBuffer.Length) Then
            Dim myReadInputReportDelegate As New ReadInputReportDelegate(AddressOf myInputReport.Read)
            ' BeginInvoke runs myInputReport.Read on a thread-pool thread; passing the delegate as
            ' state lets GetInputReportData call EndInvoke on it.
            myReadInputReportDelegate.BeginInvoke(hidHandle, readHandle, writeHandle, myDeviceDetected, inputReportBuffer, False, New AsyncCallback(AddressOf GetInputReportData), myReadInputReportDelegate)
        End If
    End Sub

    ''' <summary>
    ''' Fills _ConnectionStructure with the USB defaults, slave 1, 1500 ms scan, 5000 ms timeout and
    ''' 5 attempts, then connects. PackageDelay also gets 5000, which USBConnect2Device copies to
    ''' MBUsbPcktDly, so each USB write then waits up to 5000 ms for its reply in Glb_SendRequet.
    ''' </summary>
    Public Function UsbConnect() As Boolean
        _ConnectionStructure.ConnectionType = ConnectionTypes.USB
        _ConnectionStructure.ModBusAddr = MBUsbSlvAddrDef
        _ConnectionStructure.ScanInterval = MBUsbPollTimeDef
        _ConnectionStructure.Timeout = WrTimeOut
        _ConnectionStructure.MaxRepeat = MBUsbRqstRptDef
        _ConnectionStructure.PackageDelay = WrTimeOut

        Return ConnectDevice()
    End Function

    ''' <summary>
    ''' Connection types 1 and 2 (TCP/IP and SCADA) share the Modbus TCP path, 3 is USB HID and 4
    ''' serial; any other type returns False.
    ''' </summary>
    Public Function ConnectDevice() As Boolean
        Dim deviceResult As Integer

        ' ConnectionDataPack takes the settings first, so the request functions see the new
        ' connection type even when connecting fails.
        ConnectionDataPack = _ConnectionStructure

        Select Case _ConnectionStructure.ConnectionType
            Case ConnectionTypes.TCPIP, ConnectionTypes.SCADA
                deviceResult = TCPConnect2Device()
            Case ConnectionTypes.USB
                deviceResult = USBConnect2Device()
            Case ConnectionTypes.SERIAL
                deviceResult = SerialConnect2Device()
        End Select

        ' Only a result of 1 counts; 0 and -1 both give False.
        Return deviceResult > 0
    End Function

    ''' <summary>
    ''' Clears the abort flag and takes the slave address, timeout and retries that every connection
    ''' type shares from _ConnectionStructure. A ModBusAddr or MaxRepeat outside the Byte range
    ''' throws.
    ''' </summary>
    Private Sub SetConnectionVars()
        ' Cleared so an abort left from the previous session does not end the first wait of the
        ' new one.
        FastRqstRspns = False

        MBSlvAddrVar = CByte(_ConnectionStructure.ModBusAddr)
        MBTimeOutVar = _ConnectionStructure.Timeout
        MBRqstRptVar = CByte(_ConnectionStructure.MaxRepeat)
    End Sub

    ''' <summary>
    ''' Returns 1 when the HID device is found, 0 when it is not and -1 on an exception. The TCP
    ''' address and port are copied as well.
    ''' </summary>
    Private Function USBConnect2Device() As Integer
        Dim connectResult As Integer = 0

        Try
            SetConnectionVars()
            MBTcpAddrStr = _ConnectionStructure.TCPIPAddr
            MBPollTimeVar = _ConnectionStructure.ScanInterval
            ' CUShort throws for a port outside 0 to 65535, which the Catch turns into -1.
            MBTcpPortNo = CUShort(_ConnectionStructure.ModBusPort)
            MBUsbPcktDly = _ConnectionStructure.PackageDelay

            If FindTheHid() Then
                connectResult = 1
                ConnectStatus = True
            Else
                ConnectStatus = False
            End If
        Catch ex As Exception
            connectResult = -1
        End Try

        Return connectResult
    End Function

    ''' <summary>
    ''' Returns 1 when the Modbus TCP socket is connected, 0 when the connect fails, and -1 on an
    ''' exception, such as ModBusAddr or MaxRepeat outside the Byte range.
    ''' </summary>
    Private Function TCPConnect2Device() As Integer
        Dim connectResult As Integer = 0

        Try
            SetConnectionVars()
            MBTcpAddrStr = _ConnectionStructure.TCPIPAddr
            MBTcpPortNo = CUShort(_ConnectionStructure.ModBusPort)
            MBPollTimeVar = _ConnectionStructure.ScanInterval

            ' MbAsyncTcpConnect returns Nothing on success and the error text otherwise.
            If MbAsyncTcpConnect(MBTcpAddrStr, MBTcpPortNo) Is Nothing Then
                connectResult = 1
                ConnectStatus = True
            Else
                ConnectStatus = False
            End If
        Catch ex As Exception
            connectResult = -1
        End Try

        Return connectResult
    End Function

    ''' <summary>
    ''' Opens MBSerPort with the port settings and the data and stop bits of RS232Settings. Returns 1
    ''' when it is open and -1 when it cannot be opened.
    ''' </summary>
    Private Function SerialConnect2Device() As Integer
        Dim connectResult As Integer = 0
        Dim bitsPerByte As Integer

        Try
            SetConnectionVars()
            MBPollTimeVar = _ConnectionStructure.ScanInterval

            ' SerialPort refuses a new PortName while open, so an open port is closed first.
            If MBSerPort.IsOpen Then
                MBSerPort.Close()
            End If
            MBSerPort.PortName = _ConnectionStructure.ComPort
            MBSerPort.BaudRate = _ConnectionStructure.BaudRate
            MBSerPort.Parity = CType(_ConnectionStructure.Parity, IO.Ports.Parity)
            MBSerPort.DataBits = CInt(RS232Settings.DataBits)
            MBSerPort.StopBits = CType(CInt(RS232Settings.StopBits), IO.Ports.StopBits)
            MBSerPort.DtrEnable = _ConnectionStructure.DTR
            MBSerPort.RtsEnable = _ConnectionStructure.RTS
            MBSerPort.Open()

            ' Start bit, data bits, parity bit and stop bits, rounded up to whole milliseconds:
            ' 8N1 at 9600 baud is 10 bits, 1.04 ms, so 2.
            bitsPerByte = 1 + MBSerPort.DataBits + CInt(RS232Settings.StopBits) + If(MBSerPort.Parity = IO.Ports.Parity.None, 0, 1)
            OneByteTime = CUShort(Math.Ceiling(bitsPerByte * 1000.0 / MBSerPort.BaudRate))

            connectResult = 1
            ConnectStatus = True
        Catch ex As Exception
            ConnectStatus = False
            connectResult = -1
        End Try

        Return connectResult
    End Function

    ''' <summary>
    ''' Marks the link down and closes the HID handles; the next FindTheHid opens them again.
    ''' </summary>
    Public Sub UsbClosing()
        FastRqstRspns = False
        ConnectStatus = False
        myDeviceDetected = False
        CloseTheHid()
    End Sub

#End Region

#Region "LogFile"

    ''' <summary>
    ''' Appends one entry of the given kind to CommunicationLogFile.txt in the program folder,
    ''' writing a column header first when the file does not exist. The file is opened and closed on
    ''' every call. TxBuf and RxBuf entries print 256 bytes in hex, so Buf needs at least 256
    ''' elements. CRC OK and CRC ERROR write only a short marker with no line end, so the RxBuf
    ''' entry logged next continues that line. An unknown kind adds nothing beyond the header check.
    ''' </summary>
    Public Sub CreateLogFile(ByVal Buf() As Byte, ByVal [Type] As String, ByVal dt As DateTime)
        Dim logPath As String = Application.StartupPath & "\CommunicationLogFile.txt"

        If Not File.Exists(logPath) Then
            Dim headerWriter As StreamWriter = File.AppendText(logPath)
            headerWriter.Write(" FC  CHCK   TIME               PACKET")
            headerWriter.WriteLine()
            headerWriter.WriteLine()
            headerWriter.Close()
        End If

        Select Case [Type]
            Case "TxBuf"
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" " & FailCount.ToString() & "  ")
                ' Day, month, year, hours, minutes, seconds and milliseconds are written without
                ' zero padding; SpaceCount adds spaces so the arrow column lines up.
                sw.Write("        " & dt.Day & "." & dt.Month & "." & dt.Year & " - " & dt.Hour & "." & dt.Minute & "." & dt.Second & "." & dt.Millisecond & " ")
                sw.Write(SpaceCount(dt))
                sw.Write("--►| ")
                For i As Integer = 0 To 255
                    sw.Write(Byte_To_HexStr(Buf(i)) & " ")
                Next
                sw.WriteLine()
                sw.WriteLine()
                sw.Close()
            Case "RxBuf"
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write("    " & dt.Day & "." & dt.Month & "." & dt.Year & " - " & dt.Hour & "." & dt.Minute & "." & dt.Second & "." & dt.Millisecond & " ")
                sw.Write(SpaceCount(dt))
                sw.Write("◄--| ")
                For i As Integer = 0 To 255
                    sw.Write(Byte_To_HexStr(Buf(i)) & " ")
                Next
                sw.WriteLine()
                sw.WriteLine()
                sw.Close()
            Case "CRC OK"
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" " & FailCount.ToString() & "  ")
                sw.Write(" OK ")
                sw.Close()
            Case "CRC ERROR"
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" " & FailCount.ToString() & "  ")
                sw.Write(" ER ")
                sw.Close()
            Case "TimeOut"
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" " & FailCount.ToString() & "  ")
                sw.Write("        " & dt.Day & "." & dt.Month & "." & dt.Year & " - " & dt.Hour & "." & dt.Minute & "." & dt.Second & "." & dt.Millisecond & " ")
                sw.Write(SpaceCount(dt))
                sw.Write("     TimeOut ! ")
                sw.WriteLine()
                sw.WriteLine()
                sw.Close()
            Case "Fail"
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" " & FailCount.ToString() & "  ")
                sw.Write("        " & dt.Day & "." & dt.Month & "." & dt.Year & " - " & dt.Hour & "." & dt.Minute & "." & dt.Second & "." & dt.Millisecond & " ")
                sw.Write(SpaceCount(dt))
                sw.Write("     Fail ! ")
                sw.WriteLine()
                sw.WriteLine()
                sw.Close()
            Case "Connection Error ! "
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" " & FailCount.ToString() & "  ")
                sw.Write("        " & dt.Day & "." & dt.Month & "." & dt.Year & " - " & dt.Hour & "." & dt.Minute & "." & dt.Second & "." & dt.Millisecond & " ")
                sw.Write(SpaceCount(dt))
                sw.Write("     Connection Error ! ")
                sw.WriteLine()
                sw.WriteLine()
                sw.Close()
            Case "Device Not Connected ! "
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" " & FailCount.ToString() & "  ")
                sw.Write("        " & dt.Day & "." & dt.Month & "." & dt.Year & " - " & dt.Hour & "." & dt.Minute & "." & dt.Second & "." & dt.Millisecond & " ")
                sw.Write(SpaceCount(dt))
                sw.Write("     Device Not Connected ! ")
                sw.WriteLine()
                sw.WriteLine()
                sw.Close()
            Case "Modbus Error"
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" " & FailCount.ToString() & "  ")
                sw.Write("        " & dt.Day & "." & dt.Month & "." & dt.Year & " - " & dt.Hour & "." & dt.Minute & "." & dt.Second & "." & dt.Millisecond & " ")
                sw.Write(SpaceCount(dt))
                sw.Write("      Modbus Error ! ")
                sw.WriteLine()
                sw.WriteLine()
                sw.Close()
            Case "TCP/IP CRC Error"
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" " & FailCount.ToString() & "  ")
                sw.Write("        " & dt.Day & "." & dt.Month & "." & dt.Year & " - " & dt.Hour & "." & dt.Minute & "." & dt.Second & "." & dt.Millisecond & " ")
                sw.Write(SpaceCount(dt))
                sw.Write("      TCP/IP CRC Error ! ")
                sw.WriteLine()
                sw.WriteLine()
                sw.Close()
            Case "Incorrect Register Address"
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" " & FailCount.ToString() & "  ")
                sw.Write("        " & dt.Day & "." & dt.Month & "." & dt.Year & " - " & dt.Hour & "." & dt.Minute & "." & dt.Second & "." & dt.Millisecond & " ")
                sw.Write(SpaceCount(dt))
                sw.Write("      Incorrect Register Address ! ")
                sw.WriteLine()
                sw.WriteLine()
                sw.Close()
            ' Writes the UniqId text and ignores Buf and dt.
            Case "UniqId"
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" Uniq Id    ")
                sw.Write(UniqId)
                sw.WriteLine()
                sw.WriteLine()
                sw.Close()
            Case "Verification Error"
                Dim sw As StreamWriter = File.AppendText(logPath)
                sw.Write(" Verification Error !    ")
                sw.WriteLine()
                sw.WriteLine()
                sw.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Two uppercase hex digits: 10 gives 0A, 255 gives FF.
    ''' </summary>
    Private Function Byte_To_HexStr(ByVal byte_Input As Byte) As String
        Dim hexStr As String = Hex(byte_Input)
        If hexStr.Length = 1 Then
            hexStr = "0" & hexStr
        End If
        Return hexStr
    End Function

    ''' <summary>
    ''' Pads a log timestamp so the bar after it lines up: a one-digit second adds one space, a
    ''' one-digit millisecond two, a two-digit millisecond one. Second 5 with millisecond 7 gives
    ''' three spaces before the bar.
    ''' </summary>
    Private Function SpaceCount(ByVal dt As DateTime) As String
        Dim spaceStr As String = ""
        Dim spaceCnt As Byte = 0

        If dt.Second < 10 Then
            spaceCnt = spaceCnt + 1
        End If
        If dt.Millisecond < 10 Then
            spaceCnt = spaceCnt + 2
        End If
        If (dt.Millisecond > 9) And (dt.Millisecond < 100) Then
            spaceCnt = spaceCnt + 1
        End If

        Select Case spaceCnt
            Case 0
                spaceStr = "|"
            Case 1
                spaceStr = " |"
            Case 2
                spaceStr = "  |"
            Case 3
                spaceStr = "   |"
        End Select

        Return spaceStr
    End Function

    ''' <summary>
    ''' val2 is the high byte and val1 the low byte: (&amp;H00, &amp;H28) gives &amp;H2800.
    ''' </summary>
    Private Function BytesToUshort(ByVal val1 As Byte, ByVal val2 As Byte) As UInt16
        Return (CType(val2, UInt16) << 8) Or val1
    End Function

#End Region

#Region "USBVariables"
    ''' <summary>
    ''' hidHandle serves attribute and report calls, readHandle the overlapped input reads and
    ''' writeHandle output; FindTheHid opens all three and CloseTheHid closes them.
    ''' </summary>
    Public deviceNotificationHandle As IntPtr
    Public exclusiveAccess As Boolean
    Public hidHandle As SafeFileHandle
    Public hidUsage As String
    ''' <summary>
    ''' Cleared on read failures and by UsbClosing; the send paths call FindTheHid again while it is
    ''' False.
    ''' </summary>
    Public myDeviceDetected As Boolean
    Public myDevicePathName As String
    Public readHandle As SafeFileHandle
    Public writeHandle As SafeFileHandle
    Public UsbBufWrSucces As Boolean

    ''' <summary>
    ''' Holds the capabilities that size the report buffers in ExchangeInputAndOutputReports.
    ''' </summary>
    Public MyHid As New HidUsbClass
    Public myInputReport As New HidUsbClass.InputReportViaControlTransfer
    Public BtMdTlStrpMnItmSts As Boolean
#End Region

#Region "MasterDevEvntBtnsVar"
    Public AllEvntEnb As Boolean = False
    Public Const ExcpMsgEnb As Boolean = False

    ''' <summary>
    ''' Abort flag: while True the waits in Glb_SendRequet and Glb_ReadHoldingRegOnce and the block
    ''' loop of Glb_ReadHoldingRegister return at once, the reads with FastRqstRspnsRtnVal.
    ''' Connecting, UsbClosing and TCP_Perform_Connection_Close clear it.
    ''' </summary>
    Public FastRqstRspns As Boolean = False
    Public Const FastRqstRspnsRtnVal As Byte = &HFA

    'PC DEN SIM BUTONU ILE YOLLANAN BUTON DEGERLERI ASAGIDA.

    Public Const StopKey As UInt16 = &H1
    Public Const ManKey As UInt16 = &H2 'Man key button
    Public Const AutoKey As UInt16 = &H4
    Public Const TestKey As UInt16 = &H8 'Test key button
    Public Const RunKey As UInt16 = &H10 'Run key button
    ''' <summary>
    ''' Each value in this set is a different single bit, so any combination ORed together stays
    ''' distinguishable.
    ''' </summary>
    Public Const GCBKey As UInt16 = &H20
    Public Const MCBKey As UInt16 = &H40
    Public Const MenuPKey As UInt16 = &H80 'Menu P - Plus Commands e gore konuyorsa
    Public Const MenuMKey As UInt16 = &H100 'Menu M
    Public Const UpKey As UInt16 = &H200 'Up key button
    Public Const DownKey As UInt16 = &H400 'Down Key button

    ''' <summary>
    ''' These reuse &amp;H80 and &amp;H100, the values of MenuPKey and MenuMKey in the general set.
    ''' </summary>
    Public Const UpKeyD100MKII As UInt16 = &H80 'Up key button
    Public Const DownKeyD100MKII As UInt16 = &H100 'Down Key button

    ''' <summary>
    ''' Stop, menu and arrow values in this set are the general ones with &amp;H1000 added; GCB and
    ''' MCB are unchanged.
    ''' </summary>
    Public Const StopKeyGaldevio470 As UInt16 = &H1001
    Public Const RunKeyGaldevio470 As UInt16 = &H1004
    Public Const GCBKeyGaldevio470 As UInt16 = &H20
    Public Const MCBKeyGaldevio470 As UInt16 = &H40
    Public Const MenuPKeyGaldevio470 As UInt16 = &H1080
    Public Const MenuMKeyGaldevio470 As UInt16 = &H1100
    Public Const UpKeyGaldevio470 As UInt16 = &H1200
    Public Const DownKeyGaldevio470 As UInt16 = &H1400


    Public SimButton As UInt16 = 0

    Public SimButEnb As Boolean = False

#End Region

#Region "LedDisplayVariables"

    Public Enum D500LedBit         'bsay2yorlar C nin bitbase0 indeksli

        GCBOnLed = 0
        MCBOnLed = 1
        PGMLed0 = 2
        ServiceLed = 3
        WarnLed = 4
        AlarmLed = 5
        AutoReadyLed = 6
        EngRunLed = 7
        TestLed = 8
        RunLed = 9
        AutoLed = 10
        StopLed = 11
        MainsOkLed = 12
        DummyLed1 = 13
        MainsFLed = 14
        ManLed = 15
    End Enum
    ''' <summary>
    ''' Bit positions go up to 23, with 17 to 19 and 22 unnamed, so they fit within the 32 entries
    ''' of DevLedSts.
    ''' </summary>
    Public Enum D700LedBit
        PGMLed2 = 0
        PGMLed1 = 1
        PGMLed0 = 2
        ServiceLed = 3
        WarnLed = 4
        AlarmLed = 5
        AutoReadyLed = 6
        DummyLed1 = 7
        TestLed = 8
        AutoLed = 9
        ManLed = 10
        StopLed = 11
        RunLed = 12
        EngRunLed = 13
        GCBOnLed = 14
        DummyLed2 = 15
        PGMLed3 = 16
        MainsFLed = 20
        MainsOkLed = 21
        MCBOnLed = 23
    End Enum

    Public DevLedBytSts(3) As Integer
    Public DevLedSts(31) As Integer

    ''' <summary>
    ''' Indices into PrgStsLedImg; Glb_SetTxRxLed uses only the green pair.
    ''' </summary>
    Public Enum PrgLedSts
        GrnOff = 0
        GrnOn = 1
        YlwOff = 2
        YlwOn = 3
        RedOff = 4
        RedOn = 5
    End Enum

    ''' <summary>
    ''' Values accepted by Glb_SetTxRxLed.
    ''' </summary>
    Private Enum TxRxLedSts
        TxOff = 0
        TxOn = 1
        RxOff = 2
        RxOn = 3
        TxOffRxOff = 4
        TxOnRxOff = 5
        TxOffRxOn = 6
        TxOnRxOn = 7
    End Enum

    Public CnctTypImg() As Bitmap                '  yes
    Public PrgStsLedImg() As Bitmap         'yes
    Public AlrmImg() As Bitmap          ' yes
#End Region

#Region "MBVarsDeclaration"
    ''' <summary>
    ''' Current request parameters shared by every request function; SetMBVars and the connect
    ''' functions write them, and the block loops overwrite the address and, on USB, the size and
    ''' count.
    ''' </summary>
    Public MBSlvAddrVar As Byte = MBSlvAddrDef 'yes
    Public MBDtAddrVar As UInt16 = MBDtAddrDef 'yes
    Public MBWordOfBlckVar As Byte = MBWordOfBlckDef  'yes
    Public MBNumOfBlckVar As Byte = MBNumOfBlckDef
    Public MBRegisterDataVar As UInt16 = MBRegisterDataDef  'yes
    Public MBPollTimeVar As Int32 = MBPollTimeDef
    ''' <summary>
    ''' Used in milliseconds for Tmr_TimeOut and the socket timeouts, and multiplied by 1000 or 5000
    ''' to give the microseconds Socket.Select expects.
    ''' </summary>
    Public MBTimeOutVar As Int32 = MBTimeOutDef
    Public MBRqstRptVar As Byte = MBRqstRptDef         'TcpIpRqstRpt

#End Region

#Region "MBVarsDefaults"

    ''' <summary>
    ''' 247 is the highest Modbus unicast slave address; 0 is the broadcast address.
    ''' </summary>
    Public Const MBSlvAddrMax As Byte = 247 'yes
    Public Const MBSlvAddrMin As Byte = 0 'yes
    Public Const MBSlvAddrDef As Byte = 1 'yes

    Public Const MBDtAddrMax As UInt16 = 65535 'yes
    Public Const MBDtAddrMin As UInt16 = 0 'yes
    Public Const MBDtAddrDef As UInt16 = 10240 'yes

    ''' <summary>
    ''' 123 is the Modbus limit on registers in one Write Multiple Registers request.
    ''' </summary>
    Public Const MBWordOfBlckMax As Byte = 123 'yes
    Public Const MBWordOfBlckMin As Byte = 1 'yes
    Public Const MBWordOfBlckDef As Byte = 64 'yes

    Public Const MBNumOfBlckMax As Byte = 255 'yes
    Public Const MBNumOfBlckMin As Byte = 1 'yes
    Public Const MBNumOfBlckDef As Byte = 1 'yes

    Public Const MBRegisterDataMax As UInt16 = 65535 'yes
    Public Const MBRegisterDataMin As UInt16 = 0 'yes
    Public Const MBRegisterDataDef As UInt16 = 0

    Public Const MBPollTimeMax As Integer = 100000 'yes
    Public Const MBPollTimeMin As Integer = 1000 'yes
    Public Const MBPollTimeDef As Integer = 1200 'yes

    Public Const MBTimeOutMax As Integer = 10
    Public Const MBTimeOutMin As Integer = 1
    Public Const MBTimeOutDef As Integer = 10

    Public Const MBRqstRptMax As Byte = 255 'yes
    Public Const MBRqstRptMin As Byte = 1 'yes
    Public Const MBRqstRptDef As Byte = 5 'yes
#End Region

#Region "MBTTyVarsDefaults"

    Public Const MBSerSlvAddrMax As Byte = 247 'yes
    Public Const MBSerSlvAddrMin As Byte = 0 'yes
    Public Const MBSerSlvAddrDef As Byte = 1 'yes

    Public Const MBSerPollTimeMax As Integer = 100000 'yes
    Public Const MBSerPollTimeMin As Integer = 1000 'yes
    Public Const MBSerPollTimeDef As Integer = 1500 'yes

    Public Const MBSerTimeOutMax As Integer = 100000 'yes
    Public Const MBSerTimeOutMin As Integer = 1000 'yes
    Public Const MBSerTimeOutDef As Integer = 1000 'yes

    Public Const MBSerRqstRptMax As Byte = 255 'yes
    Public Const MBSerRqstRptMin As Byte = 1 'yes
    Public Const MBSerRqstRptDef As Byte = 5 'yes
#End Region

#Region "TCPVarsDefaults"
    Public Const MBTcpSlvAddrMax As Byte = 247 'yes
    Public Const MBTcpSlvAddrMin As Byte = 0 'yes
    Public Const MBTcpSlvAddrDef As Byte = 1 'yes

    Public Const MBTcpPollTimeMax As Integer = 900000 'yes def 1500
    Public Const MBTcpPollTimeMin As Integer = 100 'yes
    Public Const MBTcpPollTimeDef As Integer = 3000 'yes

    Public Const MBTcpTimeOutMax As Integer = 900000 'yes def 1000
    Public Const MBTcpTimeOutMin As Integer = 100 'yes
    Public Const MBTcpTimeOutDef As Integer = 3000 'yes

    Public Const MBTcpRqstRptMax As Byte = 255 'yes
    Public Const MBTcpRqstRptMin As Byte = 1 'yes
    Public Const MBTcpRqstRptDef As Byte = 5 'yes

    Public Const MBTcpPcktDlyMax As Integer = 900000
    Public Const MBTcpPcktDlyMin As Integer = 0
    Public Const MBTcpPcktDlyDef As Integer = 500
#End Region

#Region "USBVarsDefaults"
    Public Const MBUsbSlvAddrMax As Byte = 247  'yes
    Public Const MBUsbSlvAddrMin As Byte = 0    'yes
    Public Const MBUsbSlvAddrDef As Byte = 1    'yes

    Public Const MBUsbPollTimeMax As Integer = 100000   'yes
    Public Const MBUsbPollTimeMin As Integer = 1000     'yes
    Public Const MBUsbPollTimeDef As Integer = 1500     'yes

    'UsbOutCheck On
    Public Const MBUsbTimeOutMax As Integer = 10000     'yes
    Public Const MBUsbTimeOutMin As Integer = 1000      'yes
    Public Const MBUsbTimeOutDef As Integer = 1000      'yes

    Public Const MBUsbRqstRptMax As Byte = 255          'yes
    Public Const MBUsbRqstRptMin As Byte = 1            'yes
    Public Const MBUsbRqstRptDef As Byte = 5            'yes

    Public Const MBUsbPcktDlyMax As Integer = 100
    Public Const MBUsbPcktDlyMin As Integer = 0
    Public Const MBUsbPcktDlyDef As Integer = 25
    Public MBUsbPcktDly As Integer = MBUsbPcktDlyDef


    Public Const UsbMaxRdDataSize As Integer = 28  ' Biz genelde 14er 14er okuyoruz. Max Input report length usba baðlý devicelar icin sabit. Toplam data n2eders olsun Max length 28 ile bolunerk _fullblock hesaplatildiktan sonra geriye kalan yeterli olsun veyabir fazla okursa scada.Bit fazla okumanin sorunu yok.
    Public Const UsbMaxWrDataSize As Integer = 26  ' Toplam data n2eders olsun Max length 26 ile bolunerk _fullblock hesaplatildiktan sonra geriye kalan yeterli olsun veyabir fazla okursa scada.
    Public UsbMaxDataSize As Integer = UsbMaxWrDataSize
#End Region

    ''' <summary>
    ''' Set by GetInputReportData when a write echo carries another start address and cleared by
    ''' Glb_WriteMultiRegister after it steps back; cntIncorrectAddr counts such echoes until a
    ''' block's echo is right.
    ''' </summary>
    Public isIncorrectAddr As Boolean = False
    Public cntIncorrectAddr As Byte = 0
    Public Const NoSndInputTrsh As Integer = &H7FFF


#Region "AllLoopEnable"

    Public workOfflineD500 As Boolean = False   'Bunun initte alindigi degeri tekrar denetleyeceksin.
    Public AllLoopEnable As Boolean = True      'Bunun kullanilip kullanilmadigini denetleeyceksin


    ''' <summary>
    ''' Title shown on every message box in this module.
    ''' </summary>
    Public MsgBxPrgTitleStr As String = "PboToPrm"
    ''' <summary>
    ''' Advanced once per block by the read and write functions and never reset in this module.
    ''' </summary>
    Public PrgrsBarCnt As Integer = 0
#End Region

#Region "Comb_Lists"
    ''' <summary>
    ''' Device type words; TCPPackage_Recieved reads element 0.
    ''' </summary>
    Public DevTypInfo(3) As UInt16
    Public PrmTypInfo(3) As UInt16

#End Region



#Region "ModBusFunctionCodes"
    ''' <summary>
    ''' 3, 16 and 6 are standard Modbus function codes. &amp;H23 is not, and its replies go to the
    ''' separate Daltero handlers.
    ''' </summary>
    Public Const RqstTypRdHldReg As Byte = &H3
    Public Const RqstTypWrMulReg As Byte = &H10
    Public Const RqstTypWrSingReg As Byte = &H6
    ''' <summary>
    ''' Holding registers are conventionally numbered from 40001 in Modbus documentation.
    ''' </summary>
    Public Const MBFirstRegister As Integer = 40001

    Public Const RqstTypRdHldRegDaltero As Byte = &H23
    ''' <summary>
    ''' Set to RqstTypRdHldRegDaltero by Glb_SendRequet when that read is sent; Inıt_Data applies
    ''' its address check while it holds that value.
    ''' </summary>
    Public RequestType As Byte = 0
#End Region

#Region "MBVarsCount"
    ''' <summary>
    ''' MBRequestCnt counts serial sends only; MBOkCnt counts every successful attempt on any link.
    ''' </summary>
    Public MBRequestCnt As Integer = 0
    Public MBOkCnt As Integer = 0

    Public RxBytCntr As Integer = 0
    Public TxBytCntr As Integer = 0

#End Region

    ''' <summary>
    ''' 5000 ms: the serial write timeout, and the timeout and package delay UsbConnect gives a USB
    ''' link.
    ''' </summary>
    Private Const WrTimeOut As Integer = 5000
    ''' <summary>
    ''' -1 is the value SerialPort uses for an infinite timeout.
    ''' </summary>
    Private Const InfinityTimeOut As Integer = -1

    ''' <summary>
    ''' Indexed by Modbus exception code; index 0 is a placeholder because the codes start at 1.
    ''' </summary>
    Public MBErrCode() As String = {"NOT-USED", "ILLEGAL FUNCTION", "ILLEGAL DATA ADDRESS", "ILLEGAL DATA VALUE", "SLAVE DEVICE FAILURE"}

    ''' <summary>
    ''' Settings to connect with; UsbConnect fills it, and ConnectDevice and the *Connect2Device
    ''' functions read it.
    ''' </summary>
    Public _ConnectionStructure As New ConnectionParameters
    ''' <summary>
    ''' Text written to the log by the UniqId entry of CreateLogFile.
    ''' </summary>
    Public UniqId As String = "00 00 00 00 00 00 00 00 00 00 00 00"

    ''' <summary>
    ''' Shared text settings; SerialConnect2Device reads DataBits and StopBits from here with CInt,
    ''' while port name, baud rate and parity come from _ConnectionStructure.
    ''' </summary>
    Public Structure RS232Settings
        Public Shared PortName As String = "COM3"
        Public Shared BaudRate As String = "9600"
        Public Shared DataBits As String = "8"
        Public Shared StopBits As String = "1"
        Public Shared Parity As String = "None"
    End Structure

    Public Structure RS232SettingsIx
        Public Shared PortNameIx As Integer = 0
        Public Shared BaudRateIx As Integer = 3
        Public Shared DataBitsIx As Integer = 1
        Public Shared StopBitsIx As Integer = 0
        Public Shared ParityIx As Integer = 0
    End Structure


    Public Structure DevConStatus
        Public Shared SlvAddrs As Byte = 0

        Public Shared MbTcpPort As Integer = 0     'Listviewdan gondegonderine cevrilecek
        Public Shared UserIPNumber1(3) As Byte
        Public Shared UserIPNumber2(3) As Byte
        Public Shared UserIPNumber3(3) As Byte

        Public Shared EthrntEnb As Boolean = False
        Public Shared NetworkIp(3) As Byte
        Public Shared GateWayIp(3) As Byte
        Public Shared SubnetMask(3) As Byte

        Public Shared Rs485Enb As Boolean = False
        Public Shared Rs485BaudIx As Integer = 0
    End Structure

End Module
