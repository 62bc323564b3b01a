''' <summary>
''' STAND-IN for the genset controller, a device that cannot be had here. A Modbus TCP server on
''' 127.0.0.1 with 65536 holding registers in memory, all zero at start. It answers function 3
''' (read), 6 (write one) and 16 (write many) and echoes the transaction and unit ids; a request that
''' runs past register 65535 gets exception 2, any other function exception 1. Counts come from the
''' PDU; bytes after it (the RTU CRC that PrmTool appends) are ignored. Each client is served on its own
''' thread until Stop. Start it with: mono ControllerStub.exe PORT
''' </summary>
Public Class ControllerStub

    Private ReadOnly Registers(65535) As UInt16
    Private ReadOnly Listener As TcpListener
    Private ReadOnly Clients As New List(Of TcpClient)
    Private Running As Boolean

    Public Sub New(ByVal port As Integer)
        Listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim server As New ControllerStub(CInt(args(0)))
        server.Start()
        Console.WriteLine("Controller stand-in on 127.0.0.1:" & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start()
        Running = True
        Listener.Start()
        Dim serveThread As New Thread(AddressOf Serve) With {.IsBackground = True}
        serveThread.Start()
    End Sub

    ''' <summary>
    ''' Stops listening and drops the clients that are connected, as a controller that goes away.
    ''' </summary>
    Public Sub [Stop]()
        Running = False
        Listener.Stop()
        SyncLock Clients
            For Each client As TcpClient In Clients
                client.Close()
            Next
        End SyncLock
    End Sub

    Private Sub Serve()
        Do While Running
            Try
                Dim client As TcpClient = Listener.AcceptTcpClient()
                SyncLock Clients
                    Clients.Add(client)
                End SyncLock
                Dim clientThread As New Thread(Sub() ServeClient(client)) With {.IsBackground = True}
                clientThread.Start()
            Catch ex As Exception
                ' A stopped listener ends the loop.
            End Try
        Loop
    End Sub

    Private Sub ServeClient(ByVal client As TcpClient)
        Try
            Dim stream As NetworkStream = client.GetStream()
            Dim header(6) As Byte
            Do While ReadExactly(stream, header)
                ' The MBAP length counts the unit id and everything after it.
                Dim body((header(4) * 256 + header(5)) - 2) As Byte
                If Not ReadExactly(stream, body) Then
                    Exit Do
                End If
                Dim pdu() As Byte = Answer(body)
                Dim reply(6 + pdu.Length) As Byte
                Array.Copy(header, reply, 4)
                reply(4) = CByte((pdu.Length + 1) \ 256)
                reply(5) = CByte((pdu.Length + 1) And &HFF)
                reply(6) = header(6)
                Array.Copy(pdu, 0, reply, 7, pdu.Length)
                stream.Write(reply, 0, reply.Length)
            Loop
        Catch ex As Exception
            ' A dropped client ends its thread.
        End Try
        client.Close()
        SyncLock Clients
            Clients.Remove(client)
        End SyncLock
    End Sub

    Private Shared Function ReadExactly(ByVal stream As NetworkStream, ByVal buffer() As Byte) As Boolean
        Dim count As Integer = 0
        Do While count < buffer.Length
            Dim n As Integer = stream.Read(buffer, count, buffer.Length - count)
            If n = 0 Then
                Return False
            End If
            count += n
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Carries out one request PDU and returns the reply PDU.
    ''' </summary>
    Private Function Answer(ByVal pdu() As Byte) As Byte()
        SyncLock Registers
            Return AnswerLocked(pdu)
        End SyncLock
    End Function

    Private Function AnswerLocked(ByVal pdu() As Byte) As Byte()
        Dim functionCode As Byte = pdu(0)
        Dim address As Integer = pdu(1) * 256 + pdu(2)
        Dim quantity As Integer = pdu(3) * 256 + pdu(4)

        Select Case functionCode
            Case 3
                If address + quantity > 65536 Then
                    Return New Byte() {functionCode Or &H80, 2}
                End If
                Dim reply(1 + quantity * 2) As Byte
                reply(0) = 3
                reply(1) = CByte(quantity * 2)
                For i As Integer = 0 To quantity - 1
                    reply(2 + i * 2) = CByte(Registers(address + i) >> 8)
                    reply(3 + i * 2) = CByte(Registers(address + i) And &HFF)
                Next
                Return reply
            Case 6
                Registers(address) = CUShort(quantity)
                Return New Byte() {6, pdu(1), pdu(2), pdu(3), pdu(4)}
            Case 16
                If address + quantity > 65536 Then
                    Return New Byte() {functionCode Or &H80, 2}
                End If
                For i As Integer = 0 To quantity - 1
                    Registers(address + i) = CUShort(pdu(6 + i * 2) * 256 + pdu(7 + i * 2))
                Next
                Return New Byte() {16, pdu(1), pdu(2), pdu(3), pdu(4)}
            Case Else
                Return New Byte() {functionCode Or &H80, 1}
        End Select
    End Function

End Class
