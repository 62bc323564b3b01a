Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports System.Security
Imports Microsoft.Win32

Module MainControlModule

    Public languageDict As New Dictionary(Of String, String)
    Public deviceTypeWorkOffline As Integer = -1

    ''' <summary>
    ''' DataBuf must already hold at least cnfgBinFileSize elements, and PrmTypInfo at least three.
    ''' The function returns True only when the stored checksum matches.
    ''' </summary>
    Public Function ReadPrmFromFile(ByVal filename As String, ByRef DataBuf() As UInt16, ByVal cnfgBinFileSize As Integer) As Boolean
        Dim reader As BinaryReader
        Dim csum As Integer
        Dim temp16 As UInt16
        Dim counter As Integer
        Dim fs As FileStream

        ReadPrmFromFile = False

        Try
            fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
            reader = New BinaryReader(fs)
            csum = 0
            temp16 = 0
            counter = 0

            ' Only the total length is tested here. Any read that runs past the end of the file
            ' raises an exception, which the Catch below turns into a False result.
            If fs.Length >= (cnfgBinFileSize * 2 + 4) Then
                'чтение заголовка NMO
                For counter = 0 To 2
                    temp16 = reader.ReadUInt16
                    csum = csum + temp16
                    MBVariable.PrmTypInfo(counter) = temp16
                Next

                'чтение самого тела файла
                For counter = 0 To cnfgBinFileSize - 1
                    temp16 = reader.ReadUInt16
                    csum = csum + temp16
                    DataBuf(counter) = temp16
                Next 'counter

                ' The checksum is the plain sum of the three header words and all data words,
                ' compared with the 32-bit value that follows them. For example, header 1, 2, 3
                ' and data 10, 20 give 36.
                If reader.ReadUInt32 = Convert.ToUInt32(csum And &HFFFFFFFF) Then
                    ReadPrmFromFile = True
                Else
                    ReadPrmFromFile = False
                    ' PrmTypInfo is cleared on every failure path so that a rejected file leaves
                    ' no header words behind.
                    Array.Clear(MBVariable.PrmTypInfo, 0, MBVariable.PrmTypInfo.Length)
                    ' The text comes from languageDict, so that key must be loaded. A missing key
                    ' throws and falls through to the Catch.
                    MsgBox(languageDict("Fileiswrongorcorrupt!"), MsgBoxStyle.Exclamation, MBVariable.MsgBxPrgTitleStr)
                End If

            Else
                ReadPrmFromFile = False
                Array.Clear(MBVariable.PrmTypInfo, 0, MBVariable.PrmTypInfo.Length)
                MsgBox(languageDict("Fileiswrongorcorrupt!"), MsgBoxStyle.Exclamation, MBVariable.MsgBxPrgTitleStr)
            End If

            reader.Close()
            fs.Close()

        Catch ex As Exception
            If Not IsNothing(fs) Then
                fs.Close()
            End If
            MessageBox.Show("MainControlModule/ReadPrmFromFile()" & vbCrLf & ex.Message, MBVariable.MsgBxPrgTitleStr, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Array.Clear(MBVariable.PrmTypInfo, 0, MBVariable.PrmTypInfo.Length)
            Return False
        End Try

    End Function


    Public Structure ConnectionParameters
        Public ConnectionType As Integer 'тип подключения: COM, TCP/IP
        Public TCPIPAddr As String 'адрес использующийся при подкл. TCP/IP
        Public ScanInterval As Integer 'интервал цикла запроса в опросе
        Public PackageDelay As Integer 'интервал выдержки между пакетами 
        Public MaxRepeat As Integer 'количество повторов отправки запроса при потере связи
        Public Timeout As Integer 'таймаут ответа
        Public ModBusAddr As Integer 'адрес устройства на шине
        Public ModBusPort As Integer
        Public ComPort As String
        Public BaudRate As Integer
        Public Parity As Integer
        Public DTR As Boolean
        Public RTS As Boolean
        Public DataBits As Integer
        Public StopBits As Integer
        Public CancelMonitoring As Boolean
        Public OneBitTime As UInt16
        Public IPAdrrHostName As String
        Public uniqIDText As String 'string for searching
        Public SCDorWEBSCD As Integer
        ''' <summary>
        ''' With defVal False, every field keeps its zero or Nothing value. DataBits, StopBits,
        ''' OneBitTime, IPAdrrHostName, uniqIDText and SCDorWEBSCD are not set on either path.
        ''' </summary>
        Public Sub New(ByVal defVal As Boolean)
            If defVal = True Then
                ConnectionType = ConnectionTypes.TCPIP
                TCPIPAddr = "127.0.0.1"
                ScanInterval = 1500
                PackageDelay = 1000
                MaxRepeat = 5
                Timeout = 1000
                ModBusAddr = 1
                ' 502 is the standard Modbus TCP port.
                ModBusPort = 502
                ComPort = "COM1"
                BaudRate = 9600
                Parity = 0
                DTR = False
                RTS = False
                CancelMonitoring = False
            End If
        End Sub
    End Structure

    Public Enum ConnectionTypes
        None = 0
        TCPIP = 1
        SCADA = 2
        USB = 3
        SERIAL = 4
        WEBSCADA = 5
    End Enum


    '----------------- Memory structure of sets of registers -----------------
    '******************************************* РАЗДЕЛ РЕГИСТРОВ НАСТРОЙКИ *******************************************
    '____________________________________________ Регистры калибровки ____________________________________________
    'CNFG_CALIB_BLOCK    EQU     0x0000
    'CNFG_CALIB_SIZE     EQU     0x0080      ; 128 регистров
    '____________________________________________ Регистры режима ____________________________________________
    ' ----------------- Регистры программируемых величин -----------------
    'CNFG_PRG_BLOCK      EQU     0x0080
    'CNFG_PRG_SIZE       EQU     0x0080      ; 128 регистров
    '----------------- Регистры режима  ЭЛЦ и ДОЗ -----------------
    '   ПРИМЕЧАНИе: Если в файле сначала идут ЭЛЦ а потом ДОЗ, то для совместимости структуры в памяти с MACNS-100
    ' регистры каждой схемы сгруппированы блоками с номерами ступеней в каждом блоке от 0 до 15
    '
    '---------------------------ЭЛЦ
    'CNFG_ELC_BLOCK      EQU     0x0100
    'CNFG_ELC_SIZE       EQU     0x0080      ; 128 регистров
    '--------------------ДОЗ
    'CNFG_ENG_BLOCK      EQU     0x0200
    'CNFG_ENG_SIZE       EQU     0x0080      ; 128 регистров

    '---------------------------Общий (Режим)
    'CNFG_EXTR_BLOCK     EQU     0x0180
    'CNFG_EXTR_SIZE      EQU     0x0080      ; 128 регистров                       

    '____________________________________________ Регистры ввода/вывода ___________________________________________
    'CNFG_IO_BLOCK       EQU     0x0300      
    'CNFG_IO_SIZE        EQU     0x0080      ; 128 регистров   -- BI BO
    ' 0x0300            - BI
    ' 0x0300 + N        - BIG N (0..15)
    ' 0x0310            - BO
    ' 0x0310 + N        - BOG N (0..15)

    '____________________________________________ Регистры сигналов ___________________________________________
    'CNFG_SND0_BLOCK     EQU     0x0380
    'CNFG_SND1_BLOCK     EQU     0x03C0

    'CNFG_SND2_BLOCK     EQU     0x0400
    'CNFG_SND3_BLOCK     EQU     0x0440

    'CNFG_SND4_BLOCK     EQU     0x0480
    'CNFG_SND5_BLOCK     EQU     0x04C0

    'CNFG_SND6_BLOCK     EQU     0x0500
    'CNFG_SND7_BLOCK     EQU     0x0540

    'CNFG_SND_SIZE       EQU     0x0040      ; 64 регистра + 0 регистра

    '____________________________________________ Регистры коммуникаций ___________________________________________ 
    'CNFG_COMM_BLOCK     EQU     0x0580
    'CNFG_COMM_SIZE      EQU     0x0080      ; 128 регистров


    '____________________________________________ Регистры синхронизации ___________________________________________ 
    'CNFG_SYN_BLOCK      EQU     0x0600
    'CNFG_SYN_SIZE       EQU     0x0080      ; 128 регистров

    '____________________________________________ Регистры входных строк ___________________________________________ 
    'CNFG_INSTR_BLOCK    EQU     0x0680
    'CNFG_INSTR_SIZE     EQU     0x0100      ; 256 регистров -- In_Strings

    '____________________________________________ Регистры SNMP _____________________________________________________ 
    'CNFG_SNMP_BLOCK    EQU     0x0800
    'CNFG_SNMP_SIZE     EQU     0x0080      ; 128 регистров


    'Смещения наборов регистров параметров относительно начала раздела настроек (0x5000):
    Public Const CnfgRegOffs As Integer = -128
    Public Const CnfgCalibRegOffs As Integer = 0
    ''' <summary>
    ''' The calibration and programmable blocks both start at offset 0.
    ''' </summary>
    Public Const CnfgPrgRegOffs As Integer = 0
    Public Const CnfgElcRegOffs As Integer = 128
    Public Const CnfgEngRegOffs As Integer = 256
    Public Const CnfgExtrRegOffs As Integer = 384
    Public Const CnfgIORegOffs As Integer = 512
    ''' <summary>
    ''' Each signal pair takes 128 registers, because two 64-register SND blocks share one step.
    ''' </summary>
    Public Const CnfgSnd01RegOffs As Integer = 640
    Public Const CnfgSnd23RegOffs As Integer = 768
    Public Const CnfgSnd45RegOffs As Integer = 896
    Public Const CnfgSnd67RegOffs As Integer = 1024
    Public Const CnfgCommRegOffs As Integer = 1152
    Public Const CnfgSynRegOffs As Integer = 1280
    Public Const CnfgInStr1RegOffs As Integer = 1408
    Public Const CnfgInStr2RegOffs As Integer = 1536
    Public Const CnfgInStr3RegOffs As Integer = 1664
    Public Const CnfgInStr4RegOffs As Integer = 1792
    Public Const CnfgSnmpRegOffs As Integer = 1920
    ''' <summary>
    ''' 2048 covers sixteen 128-register steps, from 0 up to the SNMP block at 1920.
    ''' </summary>
    Public Const CnfgRegSize As Integer = 2048

    '***Определение языка по умолчанию***      
    Public localLanguage As String = System.Threading.Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName
    Public dictLngNameFromXML As New Dictionary(Of Integer, String)

    Public SndPresTypeStrXML As New ArrayList 'Presence
    Public SndTempTypeStrXML As New ArrayList 'Template
    Public SndPercTypeStrXML As New ArrayList 'Pertinence

    Public allSenderDict As New Dictionary(Of Integer, String)
    Public allSenderTypeDict As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' This list holds one dictionary per entry and is filled elsewhere. It starts empty.
    ''' </summary>
    Public listOfSenderValuesDict As New List(Of Dictionary(Of Integer, Integer))

    ''' <summary>
    ''' Because the field is declared WithEvents, Handles clauses bind to whatever timer is assigned
    ''' here. Nothing means no events are raised until a timer is set.
    ''' </summary>
    Public WithEvents PollingTimer As System.Windows.Forms.Timer = Nothing

End Module
