''' <summary>
''' The main window as a user works it, its buttons clicked, against the controller stand-in.
''' </summary>
Public Class MainFormTests
    Implements IDisposable

    ''' <summary>
    ''' As in ConnectTests, each test gets its own controller with every register at zero.
    ''' </summary>
    Private ReadOnly Controller As ControllerStub.ControllerStub = StartController()
    Private ReadOnly Window As MainForm

    Public Sub New()
        ' Globals are reset before the form exists, so Load starts from clean values. Show and
        ' DoEvents run Load, which fills TxtPort with its default, so the port is written only
        ' after that.
        ResetProgram()
        Window = New MainForm
        Window.Show()
        Application.DoEvents()
        Window.TxtPort.Text = ControllerPort.ToString
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Polling is switched off before closing so no tick runs during teardown. AllLoopEnable is
        ' restored because closing clears it and later tests share it.
        Window.ChkPoll.Checked = False
        Window.Close()
        Controller.Stop()
        AllLoopEnable = True
    End Sub

    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Gives up silently after 10 seconds; the assertion that follows decides the outcome.
        Do Until condition() OrElse watch.ElapsedMilliseconds > 10000
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Private Sub Connect()
        Window.BtnConnect.PerformClick()
        Assert.Equal("Connected", StateLabel.Text)
    End Sub

    <Fact>
    Public Sub StartOpensTheWindowWithItsParts()
        ' Both module-wide status items must sit in the window's one status strip.
        Assert.Contains(StateLabel, Window.Controls.OfType(Of StatusStrip).Single().Items.Cast(Of ToolStripItem))
        Assert.Contains(StateProgress, Window.Controls.OfType(Of StatusStrip).Single().Items.Cast(Of ToolStripItem))
        Assert.NotNull(PollingTimer)
        Assert.Equal("File is wrong or corrupt!", languageDict("Fileiswrongorcorrupt!"))
        Assert.Equal("127.0.0.1", Window.TxtAddress.Text)
    End Sub

    <Fact>
    Public Sub ConnectWriteThenReadBackTwoBlocksAndDisconnect()
        Connect()
        ' Two blocks of two words cover registers 300 to 303, one line of the box for each.
        Window.TxtStartAddr.Text = "300"
        Window.TxtWords.Text = "2"
        Window.TxtBlocks.Text = "2"
        Window.TxtValues.Text = "11" & vbCrLf & "22" & vbCrLf & "33" & vbCrLf & "44"
        Window.BtnWrite.PerformClick()
        Assert.Equal("Write: 1", StateLabel.Text)

        ' The box is emptied so that the lines checked below can only come from the read.
        Window.TxtValues.Text = ""
        Window.BtnRead.PerformClick()
        Assert.Equal("Read: 1", StateLabel.Text)
        Assert.Equal(New String() {"11", "22", "33", "44"}, Window.TxtValues.Lines)

        Window.BtnDisconnect.PerformClick()
        Assert.False(ConnectStatus)
    End Sub

    <Fact>
    Public Sub WriteAValueThatIsNotAWordSendsNothing()
        Connect()
        Window.TxtValues.Text = "12" & vbCrLf & "70000"
        Window.BtnWrite.PerformClick()
        Assert.Equal("Not a word: 70000", StateLabel.Text)
    End Sub

    <Fact>
    Public Sub WriteOneSetsTheRegisterAtTheStartAddress()
        Connect()
        Window.TxtStartAddr.Text = "9"
        Window.TxtValues.Text = "777"
        Window.BtnWriteOne.PerformClick()
        Assert.Equal("Write one: 1", StateLabel.Text)

        ' Reading three words from 8 brackets register 9; the block count stays at its default
        ' from Load.
        Window.TxtStartAddr.Text = "8"
        Window.TxtWords.Text = "3"
        Window.BtnRead.PerformClick()
        Assert.Equal(New String() {"0", "777", "0"}, Window.TxtValues.Lines)
    End Sub

    <Fact>
    Public Sub PollReadsEveryScanIntervalUntilTheLinkIsLost()
        ' Set before Connect, ahead of the poll interval being read when the box is checked.
        _ConnectionStructure.ScanInterval = 100
        Connect()
        Dim readsBefore As Integer = MBOkCnt
        Window.ChkPoll.Checked = True
        WaitFor(Function() MBOkCnt >= readsBefore + 2)
        Assert.True(MBOkCnt >= readsBefore + 2)

        ' Once the controller stops, a polled read fails and clears ConnectStatus, and
        ' PollingTimer_Tick then leaves the timer off.
        Controller.Stop()
        WaitFor(Function() Not ConnectStatus)
        Assert.False(ConnectStatus)
        Assert.False(PollingTimer.Enabled)
    End Sub

    <Fact>
    Public Sub StopAbortsTheNextReadAndClosingTheWindowEndsEveryLoop()
        Connect()
        ' Stop comes before Read, so that read ends with 250.
        Window.BtnStop.PerformClick()
        Window.BtnRead.PerformClick()
        Assert.Equal("Read: 250", StateLabel.Text)

        ' Closing runs FormClosing, which clears AllLoopEnable and disconnects.
        Window.Close()
        Assert.False(AllLoopEnable)
        Assert.False(ConnectStatus)
    End Sub

    <Fact>
    Public Sub OpenParameterFileShowsItsWordsAndHeader()
        ' The file is the header words 7, 8, 9, then CnfgRegSize data words starting with 500 and
        ' otherwise zero, and last a UInt32 holding the total of all the words, 524.
        Dim fileName As String = Path.GetTempFileName()
        Using writer As New BinaryWriter(File.Create(fileName))
            For Each word As UInt16 In New UInt16() {7, 8, 9, 500}
                writer.Write(word)
            Next
            writer.Write(New Byte((CnfgRegSize - 1) * 2 - 1) {})
            writer.Write(CUInt(7 + 8 + 9 + 500))
        End Using

        Window.OpenPrmFile(fileName)
        Assert.Equal("Parameter file: 7 8 9", StateLabel.Text)
        Assert.Equal(CnfgRegSize, Window.TxtValues.Lines.Length)
        Assert.Equal("500", Window.TxtValues.Lines(0))
        Assert.Equal(500, CInt(MBWrRegBuf(0)))
    End Sub

End Class
