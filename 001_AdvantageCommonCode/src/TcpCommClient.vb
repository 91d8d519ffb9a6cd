Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The client end of the program's TCP transport to the Advantage server (the listening end is the
''' service's RepeatingTimer). ServerCommunication creates it through
''' AdvantageCommonCodeLibrary.createTcpClient and hands received data to HandleIncomingData.
''' Wire framing, the same both ways: each packet is
'''   1 byte    channel number (0-255; 1 = JSON request/ResponseMessage, 255 = transport status text)
'''   4 bytes   payload length, little-endian Int32
'''   n bytes   payload, UTF-8 text
''' A packet is delivered whole, so every callback has lastChunk = True.
''' </summary>
Public Class TcpCommClient

    Public Delegate Sub ClientCallbackDelegate(ByVal receivedBytes() As Byte, ByVal channelNo As Integer, ByVal lastChunk As Boolean)

    Private ReadOnly callback As ClientCallbackDelegate
    Private ReadOnly library As AdvantageCommonCodeLibrary
    Private client As TcpClient
    Private serverAddress As IPAddress
    Private serverPort As Integer
    Private reader As Thread
    Private running As Boolean
    Private ReadOnly sendLock As New Object

    Public Sub New(ByVal callbackMethod As ClientCallbackDelegate, ByVal commonCodeLibrary As AdvantageCommonCodeLibrary)
        callback = callbackMethod
        library = commonCodeLibrary
    End Sub

    ''' <summary>Takes over a socket already connected to ip:port and starts reading from it.</summary>
    Public Sub Connect(ByVal ip As IPAddress, ByVal port As Integer, ByVal connectedClient As TcpClient)
        serverAddress = ip
        serverPort = port
        client = connectedClient
        running = True
        reader = New Thread(AddressOf ReadPackets) With {.IsBackground = True}
        reader.Start(client)
    End Sub

    Public Sub SendBytes(ByVal bytes() As Byte, ByVal channel As Integer)
        Dim packet(4 + bytes.Length) As Byte
        packet(0) = CByte(channel)
        BitConverter.GetBytes(bytes.Length).CopyTo(packet, 1)
        bytes.CopyTo(packet, 5)
        SyncLock sendLock
            client.GetStream().Write(packet, 0, packet.Length)
        End SyncLock
    End Sub

    Public Sub StopRunning()
        running = False
        If client IsNot Nothing Then client.Close()
    End Sub

    Public Function isClientRunning() As Boolean
        Return running
    End Function

    Public Function isTcpClientConnected() As Boolean
        Return running AndAlso client IsNot Nothing AndAlso client.Connected
    End Function

    ''' <summary>Opens a new connection to the last server and port.</summary>
    Public Sub reopenTcpClientToServer()
        StopRunning()
        Dim newClient As New TcpClient()
        newClient.Connect(serverAddress, serverPort)
        Connect(serverAddress, serverPort, newClient)
    End Sub

    Private Sub ReadPackets(ByVal state As Object)
        Dim socket As TcpClient = state
        Try
            Dim stream As Stream = socket.GetStream()
            Dim header(4) As Byte
            While ReadFully(stream, header)
                Dim payload(BitConverter.ToInt32(header, 1) - 1) As Byte
                If Not ReadFully(stream, payload) Then Exit While
                Try
                    callback(payload, header(0), True)
                Catch ex As Exception
                    ' A reply the handler refuses leaves its sender to time out; reading goes on.
                End Try
            End While
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        End Try
        If socket Is client Then running = False
    End Sub

    Private Shared Function ReadFully(ByVal stream As Stream, ByVal buffer() As Byte) As Boolean
        Dim offset As Integer = 0
        While offset < buffer.Length
            Dim count As Integer = stream.Read(buffer, offset, buffer.Length - offset)
            If count = 0 Then Return False
            offset += count
        End While
        Return True
    End Function
End Class
