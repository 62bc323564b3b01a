<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the controller stand-in on a free loopback port and puts the module state back between
''' tests, since every module field is shared by the whole program.
''' </summary>
Module TestSupport

    Function StartController() As ControllerStub.ControllerStub
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim controller As New ControllerStub.ControllerStub(port)
        controller.Start()
        ControllerPort = port
        Return controller
    End Function

    Public ControllerPort As Integer

    ''' <summary>
    ''' A controller for replies the stand-in never gives: each Modbus TCP request's PDU goes to
    ''' answer, and the PDU it returns is sent back under the request's header. Stop the listener to
    ''' end it.
    ''' </summary>
    Function StartFakeController(ByVal answer As Func(Of Byte(), Byte())) As Net.Sockets.TcpListener
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        ControllerPort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        Dim serveThread As New Threading.Thread(
            Sub()
                Try
                    Do
                        Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                            Dim request(259) As Byte
                            Dim count As Integer = client.GetStream().Read(request, 0, request.Length)
                            Do While count > 7
                                Dim pdu() As Byte = answer(request.Skip(7).Take(count - 7).ToArray())
                                Dim reply() As Byte = request.Take(4).Concat({CByte(0), CByte(pdu.Length + 1), request(6)}).Concat(pdu).ToArray()
                                client.GetStream().Write(reply, 0, reply.Length)
                                count = client.GetStream().Read(request, 0, request.Length)
                            Loop
                        End Using
                    Loop
                Catch ex As Exception
                    ' A stopped listener ends the thread.
                End Try
            End Sub) With {.IsBackground = True}
        serveThread.Start()
        Return listener
    End Function

    ''' <summary>
    ''' The program reads Language.xml and writes its log beside Application.StartupPath, which under
    ''' the test host is the host's folder, so the language file is put there too.
    ''' </summary>
    Sub ResetProgram()
        Dim languageFile As String = Path.Combine(Application.StartupPath, "Language.xml")
        If Not File.Exists(languageFile) Then
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Language.xml"), languageFile)
        End If
        ' A Windows Forms timer ticks only on the thread that started it, and xunit may run each
        ' test on another thread: stop the module's timer and give this thread its message queue.
        Tmr_TimeOut.Enabled = False
        Application.DoEvents()
        AllLoopEnable = True
        FastRqstRspns = False
        ConnectStatus = False
        If StateProgress Is Nothing Then
            StateProgress = New ToolStripProgressBar
        End If
        If PollingTimer Is Nothing Then
            PollingTimer = New Timer
        End If
        _ConnectionStructure = New ConnectionParameters(True)
    End Sub

    ''' <summary>
    ''' Connects over TCP/IP the way the window does, through ConnectDevice.
    ''' </summary>
    Function ConnectTcp(ByVal port As Integer) As Boolean
        ResetProgram()
        _ConnectionStructure.ModBusPort = port
        Return ConnectDevice()
    End Function

End Module
