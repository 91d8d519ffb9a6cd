Imports System.Net.Sockets
Imports System.Text

Public Class AreaAListenerTests

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Private Shared Sub WritePacket(s As NetworkStream, channel As Byte, payload As String)
        Dim body As Byte() = Encoding.UTF8.GetBytes(payload)
        s.WriteByte(channel)
        s.Write(BitConverter.GetBytes(CUInt(body.Length)), 0, 4)
        s.Write(body, 0, body.Length)
    End Sub

    Private Shared Function ReadPacket(s As NetworkStream, ByRef channel As Byte) As String
        Dim header(4) As Byte
        Dim got As Integer = 0
        Do While got < 5
            got += s.Read(header, got, 5 - got)
        Loop
        channel = header(0)
        Dim body(CInt(BitConverter.ToUInt32(header, 1)) - 1) As Byte
        got = 0
        Do While got < body.Length
            got += s.Read(body, got, body.Length - got)
        Loop
        Return Encoding.UTF8.GetString(body)
    End Function

    <Fact>
    Public Sub RequestsOnOneConnectionAreAnsweredOnTheirStatusChannelInOrder()
        Dim port As Integer = FreePort()
        Dim listener As RepeatingTimer = Nothing
        listener = New RepeatingTimer(Sub(data, conn, p, channel, finished)
                                          Dim text As String = Encoding.UTF8.GetString(data)
                                          listener.SendResponse(Encoding.UTF8.GetBytes(p & ":" & text.ToUpper), CByte(channel), conn)
                                      End Sub, 9000000UI)
        listener.StartListener(port)
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Dim s As NetworkStream = client.GetStream()
                s.ReadTimeout = 5000
                WritePacket(s, 1, "{""command"":""hello""}")
                WritePacket(s, 6, "second")
                Dim channel As Byte
                Assert.Equal(port & ":{""COMMAND"":""HELLO""}", ReadPacket(s, channel))
                Assert.Equal(1, CInt(channel))
                Assert.Equal(port & ":SECOND", ReadPacket(s, channel))
                Assert.Equal(6, CInt(channel))
            End Using
        Finally
            listener.StopListener()
        End Try
    End Sub

End Class
