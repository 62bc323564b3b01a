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
