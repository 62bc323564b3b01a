''' <summary>
''' The main window: it creates the parts that the modules use (PollingTimer, StateLabel on the
''' status strip, StateProgress, languageDict, _ConnectionStructure) and calls the module's
''' functions from its buttons.
''' </summary>
Public Class MainForm
    Inherits Form

#Region "Controls"
    ''' <summary>
    ''' The item index plus one is used as the ConnectionTypes value in both Load and
    ''' BtnConnect_Click, so the item order must follow that enumeration.
    ''' </summary>
    Friend WithEvents CmbConnectionType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
    Friend WithEvents TxtAddress As New TextBox With {.Width = 110}
    Friend WithEvents TxtPort As New TextBox With {.Width = 50}
    Friend WithEvents TxtComPort As New TextBox With {.Width = 90}
    Friend WithEvents TxtBaudRate As New TextBox With {.Width = 60}
    Friend WithEvents TxtSlaveAddr As New TextBox With {.Width = 40}
    Friend WithEvents BtnConnect As New Button With {.Text = "Connect"}
    Friend WithEvents BtnDisconnect As New Button With {.Text = "Disconnect"}
    Friend WithEvents TxtStartAddr As New TextBox With {.Width = 60}
    Friend WithEvents TxtWords As New TextBox With {.Width = 40}
    Friend WithEvents TxtBlocks As New TextBox With {.Width = 40}
    Friend WithEvents TxtValues As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Width = 300, .Height = 240}
    Friend WithEvents BtnRead As New Button With {.Text = "Read"}
    Friend WithEvents BtnWrite As New Button With {.Text = "Write"}
    Friend WithEvents BtnWriteOne As New Button With {.Text = "Write one"}
    Friend WithEvents ChkPoll As New CheckBox With {.Text = "Poll", .AutoSize = True}
    Friend WithEvents BtnStop As New Button With {.Text = "Stop"}
    Friend WithEvents BtnOpenPrm As New Button With {.Text = "Open .prm", .AutoSize = True}
    ''' <summary>
    ''' BtnBoot_Click picks the boot command by index: 0, 1, and anything else.
    ''' </summary>
    Friend WithEvents CmbBoot As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 160}
    Friend WithEvents BtnBoot As New Button With {.Text = "Boot"}
    Private FlowPanel As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
    Private StatusStrip As New StatusStrip
#End Region

    ''' <summary>
    ''' WinForms and dialogs such as OpenFileDialog need a single-threaded apartment.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New MainForm)
    End Sub

    Public Sub New()
        Text = "PrmTool"
        Width = 720
        Height = 460

        CmbConnectionType.Items.AddRange(New String() {"TCP/IP", "SCADA", "USB", "Serial"})
        CmbBoot.Items.AddRange(New String() {"Boot (8200)", "Boot D470 (8225)", "Boot DK70 (8231)"})
        CmbBoot.SelectedIndex = 0

        ' Each AddRow call is one visual row, because AddRow breaks the flow after its last
        ' control.
        AddRow(Caption("Connection"), CmbConnectionType, Caption("Address"), TxtAddress, Caption("Port"), TxtPort, Caption("COM"), TxtComPort, Caption("Baud"), TxtBaudRate)
        AddRow(Caption("Slave"), TxtSlaveAddr, BtnConnect, BtnDisconnect)
        AddRow(Caption("Start address"), TxtStartAddr, Caption("Words per block"), TxtWords, Caption("Blocks"), TxtBlocks)
        AddRow(TxtValues)
        AddRow(BtnRead, BtnWrite, BtnWriteOne, ChkPoll, BtnStop, BtnOpenPrm, CmbBoot, BtnBoot)

        ' StateProgress is created here, but StateLabel is added as it already is, so it must
        ' exist before this constructor runs.
        StateProgress = New ToolStripProgressBar
        StatusStrip.Items.Add(StateLabel)
        StatusStrip.Items.Add(StateProgress)
        Controls.Add(FlowPanel)
        Controls.Add(StatusStrip)
    End Sub

    Private Sub AddRow(ByVal ParamArray rowControls() As Control)
        FlowPanel.Controls.AddRange(rowControls)
        ' The flow break after the last control starts the next row. A call with no controls would
        ' index -1 and throw.
        FlowPanel.SetFlowBreak(rowControls(rowControls.Length - 1), True)
    End Sub

    Private Function Caption(ByVal captionText As String) As Label
        Return New Label With {.Text = captionText, .AutoSize = True, .Margin = New Padding(3, 7, 0, 0)}
    End Function

    ''' <summary>
    ''' Creates PollingTimer, loads languageDict from Language.xml beside the program and fills the
    ''' connection and block fields with their defaults.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' PollingTimer exists only once the form has loaded, and ChkPoll_CheckedChanged and
        ' PollingTimer_Tick both depend on it.
        PollingTimer = New Timer
        AddHandler PollingTimer.Tick, AddressOf PollingTimer_Tick

        Dim languageDoc As New Xml.XmlDocument
        ' A missing or malformed Language.xml throws here, inside the Load event.
        languageDoc.Load(Application.StartupPath & "\Language.xml")
        For Each textNode As Xml.XmlNode In languageDoc.SelectNodes("/Language/Text")
            languageDict(textNode.Attributes("Key").Value) = textNode.InnerText
        Next

        _ConnectionStructure = New ConnectionParameters(True)
        ' Subtracting one undoes the index-plus-one mapping used for the combo box.
        CmbConnectionType.SelectedIndex = _ConnectionStructure.ConnectionType - 1
        TxtAddress.Text = _ConnectionStructure.TCPIPAddr
        TxtPort.Text = _ConnectionStructure.ModBusPort.ToString
        TxtComPort.Text = _ConnectionStructure.ComPort
        TxtBaudRate.Text = _ConnectionStructure.BaudRate.ToString
        TxtSlaveAddr.Text = _ConnectionStructure.ModBusAddr.ToString
        TxtStartAddr.Text = MBDtAddrDef.ToString
        TxtWords.Text = MBWordOfBlckDef.ToString
        TxtBlocks.Text = MBNumOfBlckDef.ToString
    End Sub

#Region "Connection"
    ''' <summary>
    ''' Only non-USB links copy the text fields into _ConnectionStructure. Each number passes
    ''' through SetTxtVar with a range and a fallback value, for example port 1 to 65535 with 502.
    ''' USB goes through UsbConnect, which uses none of these fields.
    ''' </summary>
    Private Sub BtnConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnConnect.Click
        Dim connectResult As Boolean

        If CmbConnectionType.SelectedIndex + 1 = ConnectionTypes.USB Then
            connectResult = UsbConnect()
        Else
            _ConnectionStructure.ConnectionType = CmbConnectionType.SelectedIndex + 1
            _ConnectionStructure.TCPIPAddr = TxtAddress.Text
            _ConnectionStructure.ModBusPort = SetTxtVar(TxtPort.Text, 1, 65535, 502)
            _ConnectionStructure.ComPort = TxtComPort.Text
            _ConnectionStructure.BaudRate = SetTxtVar(TxtBaudRate.Text, 1, Integer.MaxValue, 9600)
            _ConnectionStructure.ModBusAddr = SetTxtVar(TxtSlaveAddr.Text, MBSlvAddrMin, MBSlvAddrMax, MBSlvAddrDef)
            connectResult = ConnectDevice()
        End If

        ' The label reflects only the Boolean result; ConnectStatus is set by the connect
        ' functions themselves.
        StateLabel.Text = If(connectResult, "Connected", "Not connected")
    End Sub

    Private Sub BtnDisconnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnDisconnect.Click
        Disconnect()
        StateLabel.Text = "Disconnected"
    End Sub

    Private Sub Disconnect()
        ' The choice follows ConnectionDataPack.ConnectionType, the type of the link that was
        ' opened, not the current combo box selection. TCP/IP and SCADA both reach the
        ' asynchronous TCP close.
        Select Case ConnectionDataPack.ConnectionType
            Case ConnectionTypes.USB
                UsbClosing()
            Case ConnectionTypes.SERIAL
                MBSerPort.Close()
            Case Else
                MbAsyncTcpDisConnect()
        End Select
        ' Cleared whatever the close did, so later polling ticks keep the timer off.
        ConnectStatus = False
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Cleared before Disconnect so that no loop is still enabled while the link closes; the
        ' window tests check it is False after closing.
        AllLoopEnable = False
        Disconnect()
    End Sub
#End Region

#Region "Registers"
    ''' <summary>
    ''' Sets the block globals from the start address, words and blocks fields, and resets the
    ''' progress bar for a transfer of that many blocks.
    ''' </summary>
    Private Sub SetBlockFields()
        ' SetMBVars takes the start address, words per block and block count in that order, each
        ' bounded by its own Min, Max and Def constants.
        SetMBVars(SetTxtVar(TxtStartAddr.Text, MBDtAddrMin, MBDtAddrMax, MBDtAddrDef), SetTxtVar(TxtWords.Text, MBWordOfBlckMin, MBWordOfBlckMax, MBWordOfBlckDef), SetTxtVar(TxtBlocks.Text, MBNumOfBlckMin, MBNumOfBlckMax, MBNumOfBlckDef))
        PrgrsBarCnt = 0
        ' The bar's scale is the number of blocks, and PrgrsBarCnt restarts from zero for the new
        ' transfer.
        StateProgress.Maximum = MBNumOfBlckVar
    End Sub

    ''' <summary>
    ''' The words of the values box, one a line; blank lines are skipped. Returns Nothing and names
    ''' the line when one is not a 16-bit unsigned value.
    ''' </summary>
    Private Function ValueWords() As UInt16()
        ' Splitting on CR and LF separately with RemoveEmptyEntries drops the empty piece between
        ' CR and LF as well as blank lines. For example, "11" CR LF CR LF "22" gives {"11", "22"}.
        Dim valueLines() As String = TxtValues.Text.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        ' An empty box gives a zero-length array rather than Nothing, which is why
        ' BtnWriteOne_Click also checks Length.
        Dim words(valueLines.Length - 1) As UInt16

        For i As Integer = 0 To valueLines.Length - 1
            ' The first bad line stops the parse, so nothing is written. For example, "12" then
            ' "70000" shows "Not a word: 70000".
            If Not valueLines(i).IsUShort Then
                StateLabel.Text = "Not a word: " & valueLines(i)
                Return Nothing
            End If
            words(i) = CUShort(valueLines(i))
        Next
        Return words
    End Function

    ''' <summary>
    ''' words must hold at least wordCount entries; only that many are shown.
    ''' </summary>
    Private Sub ShowWords(ByVal words() As UInt16, ByVal wordCount As Integer)
        Dim wordLines(wordCount - 1) As String
        For i As Integer = 0 To wordCount - 1
            wordLines(i) = words(i).ToString
        Next
        ' Joining with vbCrLf keeps the TextBox Lines property in step with the words, one per
        ' line.
        TxtValues.Text = String.Join(vbCrLf, wordLines)
    End Sub

    Private Sub ReadRegisters()
        Dim wordCount As Integer
        Dim readResult As Byte

        SetBlockFields()
        ' CInt converts the word count first, so the product is computed as Integer; 3 words times
        ' 2 blocks gives 6 words.
        wordCount = CInt(MBWordOfBlckVar) * MBNumOfBlckVar
        readResult = Glb_ReadHoldingRegister()
        ' Only result 1 refreshes the box. Other codes, such as 2 for a Modbus exception or 250
        ' after Stop, leave it as it was and appear only in the label.
        If readResult = 1 Then
            ShowWords(MBRdRegBuf, wordCount)
        End If
        StateLabel.Text = "Read: " & readResult
    End Sub

    Private Sub BtnRead_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnRead.Click
        ReadRegisters()
    End Sub

    ''' <summary>
    ''' The timer is held while a read runs, since the read pumps messages; it goes on only while
    ''' Poll is checked and the link is up.
    ''' </summary>
    Private Sub PollingTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        PollingTimer.Enabled = False
        ReadRegisters()
        PollingTimer.Enabled = ChkPoll.Checked And ConnectStatus
    End Sub

    Private Sub BtnWrite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnWrite.Click
        Dim words() As UInt16 = ValueWords()

        If words IsNot Nothing Then
            ' Words are copied from slot 0 before the block fields are applied, and the fields,
            ' not the number of lines, decide how many words are sent. If the box has fewer lines,
            ' the rest of MBWrRegBuf keeps earlier values; if it has more lines than the buffer
            ' holds, CopyTo throws.
            words.CopyTo(MBWrRegBuf, 0)
            SetBlockFields()
            StateLabel.Text = "Write: " & Glb_WriteMultiRegister()
        End If
    End Sub

    Private Sub BtnWriteOne_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnWriteOne.Click
        Dim words() As UInt16 = ValueWords()

        If words IsNot Nothing AndAlso words.Length > 0 Then
            SetBlockFields()
            ' Only the first value is used, and it goes to the start address field; the words and
            ' blocks fields are applied as well.
            MBRegisterDataVar = words(0)
            StateLabel.Text = "Write one: " & Glb_WriteSingleRegister()
        End If
    End Sub

    Private Sub ChkPoll_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ChkPoll.CheckedChanged
        ' The interval is read from MBPollTimeVar only when the box changes, so a later change to
        ' it takes effect at the next check.
        PollingTimer.Interval = MBPollTimeVar
        PollingTimer.Enabled = ChkPoll.Checked
    End Sub

    Private Sub BtnStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnStop.Click
        ' Only raises FastRqstRspns; the next read then returns 250 without a normal reply, as the
        ' window tests show.
        FastRqstRspns = True
    End Sub
#End Region

#Region "ParameterFile"
    Private Sub BtnOpenPrm_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnOpenPrm.Click
        Using openDialog As New OpenFileDialog With {.Filter = "Parameter files (*.prm)|*.prm|All files (*.*)|*.*"}
            If openDialog.ShowDialog(Me) = DialogResult.OK Then
                OpenPrmFile(openDialog.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Loads the file's words into MBWrRegBuf, ready for Write, and shows them with the header.
    ''' </summary>
    Friend Sub OpenPrmFile(ByVal fileName As String)
        ' A failed read leaves the label and the box as they were. On success the first three
        ' header words go to PrmTypInfo and the data fills MBWrRegBuf, so words 7, 8, 9, 500 show
        ' "7 8 9" with 500 in slot 0.
        If ReadPrmFromFile(fileName, MBWrRegBuf, CnfgRegSize) Then
            ShowWords(MBWrRegBuf, CnfgRegSize)
            StateLabel.Text = "Parameter file: " & PrmTypInfo(0) & " " & PrmTypInfo(1) & " " & PrmTypInfo(2)
        End If
    End Sub
#End Region

    Private Sub BtnBoot_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnBoot.Click
        Dim bootResult As Boolean

        ' The indexes follow the CmbBoot item order set in the constructor; Case Else covers the
        ' DK70 entry.
        Select Case CmbBoot.SelectedIndex
            Case 0
                bootResult = SendBootCommand()
            Case 1
                bootResult = SendBootCommandD470()
            Case Else
                bootResult = SendBootCommandDK70()
        End Select
        StateLabel.Text = "Boot: " & bootResult
    End Sub

End Class
