''' <summary>
''' USB HID transfers and boot commands through the program's own calls, on the stand-in of the
''' Windows HID API, which forwards each frame to the controller stand-in; what is read or written
''' over USB is checked over TCP/IP.
''' </summary>
Public Class UsbTests
    Implements IDisposable

    Private ReadOnly Controller As ControllerStub.ControllerStub = StartController()

    Public Sub New()
        ' USB calls reach the controller through the port named in this variable, so it is set
        ' before any of them.
        Environment.SetEnvironmentVariable("PRMTOOL_CONTROLLER_PORT", ControllerPort.ToString)
        ResetProgram()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        UsbClosing()
        MbAsyncTcpDisConnect()
        Controller.Stop()
    End Sub

    ''' <summary>
    ''' Checks USB results over a fresh TCP connection, reading the words in one block from the
    ''' given address.
    ''' </summary>
    Private Shared Function ReadOverTcp(ByVal address As UInt16, ByVal words As Byte) As UInt16()
        Assert.True(ConnectTcp(ControllerPort))
        SetMBVars(address, words, 1)
        Assert.Equal(1, CInt(Glb_ReadHoldingRegister()))
        Return MBRdRegBuf.Take(words).ToArray()
    End Function

    <Fact>
    Public Sub ReadSixtyFourWordsInThreeUsbBlocks()
        Dim words(63) As UInt16
        For i As Integer = 0 To 63
            words(i) = CUShort(500 + i)
        Next
        ' The 64 words are written over TCP as 2 blocks of 32. They are then read back over USB as
        ' a single 64-word request.
        Assert.True(ConnectTcp(ControllerPort))
        words.CopyTo(MBWrRegBuf, 0)
        SetMBVars(1000, 32, 2)
        Assert.Equal(1, CInt(Glb_WriteMultiRegister()))

        Assert.True(UsbConnect())
        Assert.True(ConnectStatus)
        Assert.Equal(ConnectionTypes.USB, ConnectionDataPack.ConnectionType)
        SetMBVars(1000, 64, 1)
        Assert.Equal(1, CInt(Glb_ReadHoldingRegister()))
        ' The USB read split the request into 3 blocks, even though 1 was asked for.
        Assert.Equal(3, CInt(MBNumOfBlckVar))
        Assert.Equal(words, MBRdRegBuf.Take(64).ToArray())
    End Sub

    <Fact>
    Public Sub WriteThirtyWordsOverUsb()
        Assert.True(UsbConnect())
        For i As Integer = 0 To 29
            MBWrRegBuf(i) = CUShort(7000 + i)
        Next
        SetMBVars(2000, 30, 1)
        Assert.Equal(1, CInt(Glb_WriteMultiRegister()))
        ' Over USB, 30 words go out as 2 blocks.
        Assert.Equal(2, CInt(MBNumOfBlckVar))

        Assert.Equal(MBWrRegBuf.Take(30).ToArray(), ReadOverTcp(2000, 30))
    End Sub

    <Fact>
    Public Sub WholeUsbBlocksKeepTheirSizeToTheLastBlock()
        Assert.True(UsbConnect())
        ' One attempt per request, so a failed block would fail the call.
        MBRqstRptVar = 1
        For i As Integer = 0 To 51
            MBWrRegBuf(i) = CUShort(3000 + i)
        Next
        SetMBVars(3000, 52, 1)
        Assert.Equal(1, CInt(Glb_WriteMultiRegister()))

        SetMBVars(3000, 56, 1)
        Assert.Equal(1, CInt(Glb_ReadHoldingRegister()))
        ' The read covers 4 words past those written, and these come back as zeros after the 52
        ' written words.
        Assert.Equal(MBWrRegBuf.Take(52).Concat(New UInt16(3) {}).ToArray(), MBRdRegBuf.Take(56).ToArray())
    End Sub

    ''' <summary>
    ''' The first five write echoes name the next address up, as from a device that has lost its
    ''' place; a right echo would follow.
    ''' </summary>
    <Fact>
    Public Sub FiveWriteEchoesOfAnotherAddressEndTheWriteAsAConnectionError()
        Dim wrongEchoes As Integer = 0
        Dim fake As Net.Sockets.TcpListener = StartFakeController(
            Function(pdu)
                wrongEchoes += 1
                ' The echo has function 16, address and quantity copied, and the low address byte
                ' raised by one for the first five requests. For 2000 = &H07D0 that byte goes from
                ' &HD0 to &HD1.
                Return New Byte() {16, pdu(1), CByte(pdu(2) + If(wrongEchoes <= 5, 1, 0)), pdu(3), pdu(4)}
            End Function)
        Try
            ' Points the USB side at the fake controller before connecting.
            Environment.SetEnvironmentVariable("PRMTOOL_CONTROLLER_PORT", ControllerPort.ToString)
            Assert.True(UsbConnect())
            SetMBVars(2000, 2, 2)

            ' After five wrong echoes the write returns 255. Exactly five requests were sent, so
            ' no sixth one was made.
            Assert.Equal(255, CInt(Glb_WriteMultiRegister()))
            Assert.Equal(5, wrongEchoes)
        Finally
            fake.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub EachBootCommandSetsItsRegister()
        Assert.True(UsbConnect())
        ' Each boot command must return True. Each one is then shown to have written 1 to its own
        ' register (8200, 8225, 8231).
        Assert.True(SendBootCommand())
        Assert.True(SendBootCommandD470())
        Assert.True(SendBootCommandDK70())

        Assert.Equal(New UInt16() {1}, ReadOverTcp(8200, 1))
        Assert.Equal(New UInt16() {1}, ReadOverTcp(8225, 1))
        Assert.Equal(New UInt16() {1}, ReadOverTcp(8231, 1))
    End Sub

    <Fact>
    Public Sub AfterUsbClosingTheLastAttemptReconnects()
        Assert.True(UsbConnect())
        UsbClosing()
        Assert.False(ConnectStatus)
        ' One attempt with a 100 timeout, so the read succeeds only if that attempt reconnects
        ' USB.
        MBRqstRptVar = 1
        MBTimeOutVar = 100
        SetMBVars(0, 2, 1)

        Assert.Equal(1, CInt(Glb_ReadHoldingRegister()))
        Assert.True(ConnectStatus)
    End Sub

    <Fact>
    Public Sub WithNoControllerBehindTheDeviceAReadGetsNoResponse()
        Assert.True(UsbConnect())
        ' USB stays connected, but nothing answers behind it.
        Controller.Stop()
        MBRqstRptVar = 1
        MBTimeOutVar = 100
        SetMBVars(0, 2, 1)

        ' The read returns 3 (no response), and the connection is marked down.
        Assert.Equal(3, CInt(Glb_ReadHoldingRegister()))
        Assert.False(ConnectStatus)
    End Sub

End Class
