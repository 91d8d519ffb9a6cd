Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The listening end of the TCP transport that ServerMessaging starts. It speaks the framing of
''' the client TcpCommClient: each packet is one channel byte, the payload length as 4 bytes
''' little-endian, then the UTF-8 payload. A request's channel is its message type; the reply goes
''' back on its status channel (the type, or 255 for an error).
''' The callback gets (payload, connection id, listening port, channel, finished); the connection
''' id is what SendResponse takes to find the client again. A request whose callback throws is
''' answered on channel 255 with "error Type : message", as ProcessRequest answers its own failures.
''' </summary>
Friend NotInheritable Class RepeatingTimer

    Friend Delegate Sub MessageHandler(data As Byte(), nConnection As Integer, port As Integer, nChannel As Integer, bFinished As Boolean)

    Private ReadOnly _handler As MessageHandler
    Private ReadOnly _maxLength As UInteger
    Private _listener As TcpListener = Nothing
    Private _port As Integer
    Private _running As Boolean = False
    Private _nextConnection As Integer = 0
    Private ReadOnly _connections As New Dictionary(Of Integer, TcpClient)

    ''' <summary>
    ''' maxLength is the largest payload accepted; a longer packet closes its connection.
    ''' </summary>
    Friend Sub New(handler As MessageHandler, maxLength As UInteger)
        _handler = handler
        _maxLength = maxLength
    End Sub

    Friend Sub StartListener(port As Integer)
        _port = port
        _listener = New TcpListener(IPAddress.Any, port)
        _listener.Start()
        _running = True
        Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "Listener " & port}
        acceptThread.Start()
    End Sub

    Friend Sub StopListener()
        _running = False
        If _listener IsNot Nothing Then _listener.Stop()
        SyncLock _connections
            For Each c In _connections.Values
                c.Close()
            Next
            _connections.Clear()
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        Do While _running
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch ex As SocketException
                Exit Do
            Catch ex As ObjectDisposedException
                Exit Do
            End Try
            Dim id As Integer = Interlocked.Increment(_nextConnection)
            SyncLock _connections
                _connections(id) = client
            End SyncLock
            Dim readThread As New Thread(Sub() ReadLoop(id, client)) With {.IsBackground = True}
            readThread.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Reads packets until the client closes; each whole packet is handed to the callback on this
    ''' connection's thread, so one client's requests are answered in order.
    ''' </summary>
    Private Sub ReadLoop(id As Integer, client As TcpClient)
        Try
            Dim stream As NetworkStream = client.GetStream()
            Dim header(4) As Byte
            Do While _running AndAlso ReadExactly(stream, header, 5)
                Dim length As UInteger = BitConverter.ToUInt32(header, 1)
                If length > _maxLength Then Exit Do
                Dim payload(CInt(length) - 1) As Byte
                If Not ReadExactly(stream, payload, CInt(length)) Then Exit Do
                Try
                    _handler(payload, id, _port, header(0), True)
                Catch ex As Exception
                    ' A request the handler could not take is answered on the status channel.
                    SendResponse(Text.Encoding.UTF8.GetBytes("error " & ex.GetType.Name & " : " & ex.Message), 255, id)
                End Try
            Loop
        Catch ex As IO.IOException
            ' The client went away mid-packet; its connection is simply dropped.
        Catch ex As ObjectDisposedException
        Finally
            SyncLock _connections
                _connections.Remove(id)
            End SyncLock
            client.Close()
        End Try
    End Sub

    Private Shared Function ReadExactly(stream As NetworkStream, buffer As Byte(), count As Integer) As Boolean
        Dim offset As Integer = 0
        Do While offset < count
            Dim n As Integer = stream.Read(buffer, offset, count - offset)
            If n <= 0 Then Return False
            offset += n
        Loop
        Return True
    End Function

    Friend Sub SendResponse(data As Byte(), nChannel As Byte, nConnection As Integer)
        Dim client As TcpClient = Nothing
        SyncLock _connections
            _connections.TryGetValue(nConnection, client)
        End SyncLock
        If client Is Nothing Then Exit Sub
        Dim packet(4 + data.Length) As Byte
        packet(0) = nChannel
        BitConverter.GetBytes(CUInt(data.Length)).CopyTo(packet, 1)
        data.CopyTo(packet, 5)
        client.GetStream().Write(packet, 0, packet.Length)
    End Sub

End Class
