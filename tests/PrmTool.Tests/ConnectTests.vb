''' <summary>
''' Connecting through ConnectDevice and the Glb_ transfers, against the controller stand-in over
''' TCP/IP and SCADA, and over a pseudo-terminal pair for serial.
''' </summary>
Public Class ConnectTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts its own controller with all
    ''' registers zero, and Dispose stops it again.
    ''' </summary>
    Private ReadOnly Controller As ControllerStub.ControllerStub = StartController()

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The link and status are module-wide, so they are reset here; otherwise the next test
        ' would inherit them.
        MbAsyncTcpDisConnect()
        ConnectStatus = False
        Controller.Stop()
    End Sub

    <Fact>
    Public Sub ReadTwoBlocksOverTcp()
        Assert.True(ConnectTcp(ControllerPort))
        Assert.True(ConnectStatus)
        For i As Integer = 0 To 5
            MBWrRegBuf(i) = CUShort(100 + i)
        Next
        ' One block of six words to registers 200 through 205.
        SetMBVars(200, 6, 1)
        Assert.Equal(1, CInt(Glb_WriteMultiRegister()))

        ' Two blocks of three words read the same six registers back. The seventh slot is checked
        ' to be 0, not a leftover value.
        SetMBVars(200, 3, 2)
        Assert.Equal(1, CInt(Glb_ReadHoldingRegister()))
        Assert.Equal(New UInt16() {100, 101, 102, 103, 104, 105, 0}, MBRdRegBuf.Take(7).ToArray())
    End Sub

    <Fact>
    Public Sub WriteBlocksOverScadaAndReadThemBack()
        ResetProgram()
        _ConnectionStructure.ConnectionType = ConnectionTypes.SCADA
        _ConnectionStructure.ModBusPort = ControllerPort
        Assert.True(ConnectDevice())
        For i As Integer = 0 To 9
            MBWrRegBuf(i) = CUShort(i * 1000)
        Next
        ' Three blocks of two words cover 65530 through 65535. 65530 + 6 = 65536 is not above the
        ' limit, so the last register is accepted. Only slots 0 to 5 are sent.
        SetMBVars(65530, 2, 3)
        Assert.Equal(1, CInt(Glb_WriteMultiRegister()))

        SetMBVars(65530, 6, 1)
        Assert.Equal(1, CInt(Glb_ReadHoldingRegister()))
        Assert.Equal(New UInt16() {0, 1000, 2000, 3000, 4000, 5000}, MBRdRegBuf.Take(6).ToArray())
    End Sub

    <Fact>
    Public Sub WriteOneRegisterAndReadItBack()
        Assert.True(ConnectTcp(ControllerPort))
        SetMBVars(7, 1, 1)
        MBRegisterDataVar = 4321
        Assert.Equal(1, CInt(Glb_WriteSingleRegister()))
        ' MBSnglWrRtnData holds the value the controller echoed back.
        Assert.Equal(4321, CInt(MBSnglWrRtnData))

        ' Reading 6 to 8 brackets register 7, so a write to a neighbouring register would show up.
        SetMBVars(6, 3, 1)
        Assert.Equal(1, CInt(Glb_ReadHoldingRegister()))
        Assert.Equal(New UInt16() {0, 4321, 0}, MBRdRegBuf.Take(3).ToArray())
    End Sub

    <Fact>
    Public Sub ReadPastTheLastRegisterGivesIllegalDataAddress()
        Assert.True(ConnectTcp(ControllerPort))
        ' 65530 + 10 = 65540 exceeds 65536, so the controller answers with exception 2, and the
        ' read returns 2 with the code stored in MBFuncErrCode.
        SetMBVars(65530, 10, 1)

        Assert.Equal(2, CInt(Glb_ReadHoldingRegister()))
        Assert.Equal("ILLEGAL DATA ADDRESS", MBErrCode(MBHandFunction.MBFuncErrCode))
    End Sub

    <Fact>
    Public Sub AnExceptionCodePastTheNamedOnesIsStillAModbusError()
        ' Every request gets function 3 with exception code 6, a code outside the named ones. The
        ' read must still return 2 and keep the raw code.
        Dim fake As Net.Sockets.TcpListener = StartFakeController(Function(pdu) New Byte() {&H83, 6})
        Try
            Assert.True(ConnectTcp(ControllerPort))
            SetMBVars(0, 1, 1)
            Assert.Equal(2, CInt(Glb_ReadHoldingRegister()))
            Assert.Equal(6, CInt(MBHandFunction.MBFuncErrCode))
        Finally
            fake.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AReadWhoseLastAttemptFailsKeepsTheTcpLinkType()
        Assert.True(ConnectTcp(ControllerPort))
        ' The controller goes away after the connect, so the single 200 ms attempt set below
        ' fails.
        Controller.Stop()
        MBRqstRptVar = 1
        MBTimeOutVar = 200
        SetMBVars(0, 2, 1)

        Assert.NotEqual(1, CInt(Glb_ReadHoldingRegister()))
        Assert.Equal(ConnectionTypes.TCPIP, ConnectionDataPack.ConnectionType)
        Assert.False(ConnectStatus)
    End Sub

    ''' <summary>
    ''' A refused connect leaves an unconnected socket; the send's reconnect then finds no such host.
    ''' </summary>
    <Fact>
    Public Sub ASendWhoseReconnectFindsNoHostEndsWithoutAnError()
        Controller.Stop()
        ' A refused connect still returns a socket object. Sending with a host that cannot be
        ' resolved then passes as long as no exception escapes.
        Assert.NotNull(MbAsyncTcpConnect("127.0.0.1", CUShort(ControllerPort)))
        MBTcpAddrStr = "no such host"
        WriteAsyncData_RainbowScada(1, CreateMbTcpHeader(1, MBTxBuf, 8))
    End Sub

    <Fact>
    Public Sub ConnectToAClosedPortFails()
        Controller.Stop()
        Assert.False(ConnectTcp(ControllerPort))
        Assert.False(ConnectStatus)
    End Sub

    <Fact>
    Public Sub CommunicationLogGetsTheRequestAndTheReply()
        Dim logPath As String = Application.StartupPath & "\CommunicationLogFile.txt"
        If File.Exists(logPath) Then
            File.Delete(logPath)
        End If
        Assert.True(ConnectTcp(ControllerPort))
        SetMBVars(0, 1, 1)
        Assert.Equal(1, CInt(Glb_ReadHoldingRegister()))

        Dim logText As String = File.ReadAllText(logPath)
        ' The request is logged as the RTU frame, slave 1, function 3, address 0, count 1,
        ' followed by its two CRC bytes.
        Assert.Contains("--►| 01 03 00 00 00 01 84 0A", logText)
        Assert.Contains("◄--| 01 03 02 00 00 ", logText)
    End Sub

    ''' <summary>
    ''' Mono opens a serial port only where it can set the DTR line, which a pseudo-terminal has not,
    ''' so here the serial link ends in ConnectDevice's failure path and no request is written.
    ''' </summary>
    <Fact>
    Public Sub SerialConnectOnAPseudoTerminalFailsSinceMonoCannotSetItsDtrLine()
        ' socat links two pseudo-terminals under fixed names; the loop below waits, with no time
        ' limit, until the first link exists.
        Dim link As Process = Process.Start("socat", "pty,raw,echo=0,link=/tmp/prmtool-tty0 pty,raw,echo=0,link=/tmp/prmtool-tty1")
        Try
            Do Until File.Exists("/tmp/prmtool-tty0")
                Threading.Thread.Sleep(50)
            Loop
            ResetProgram()
            _ConnectionStructure.ConnectionType = ConnectionTypes.SERIAL
            _ConnectionStructure.ComPort = "/tmp/prmtool-tty0"
            ' One repeat keeps the failing connect short.
            _ConnectionStructure.MaxRepeat = 1

            Assert.False(ConnectDevice())
            Assert.False(ConnectStatus)
            Assert.False(MBSerPort.IsOpen)
        Finally
            link.Kill()
        End Try
    End Sub

End Class
