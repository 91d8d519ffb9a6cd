Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports AdvantageCommonCode

Public Class ListenerTests

    ''' <summary>
    ''' Binds port 0 to get a free port and releases it. Another process could take it before
    ''' StartListener.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>
    ''' 001's TcpCommClient sends three requests on one connection; the listener hands each to the
    ''' callback with its channel and answers on that channel in order, a failed one on 255.
    ''' </summary>
    <Fact>
    Public Sub RequestsFromTheClientAreAnsweredOnTheirChannelInOrder()
        Dim port As Integer = FreePort()
        ' Declared before the lambda is built, so the callback can call SendResponse on this same
        ' instance.
        Dim listener As RepeatingTimer = Nothing
        listener = New RepeatingTimer(Sub(data, conn, p, channel, finished)
                                          Dim text As String = Encoding.UTF8.GetString(data)
                                          ' A handler that throws is what produces the error reply
                                          ' on channel 255.
                                          If text = "fail" Then Throw New InvalidOperationException("no handler")
                                          ' The reply is the callback's port, a colon and the
                                          ' upper-cased request. "second" on channel 6 becomes
                                          ' "6|<port>:SECOND" at the client.
                                          listener.SendResponse(Encoding.UTF8.GetBytes(p & ":" & text.ToUpper), CByte(channel), conn)
                                      End Sub, 9000000UI)
        listener.StartListener(port)
        Dim replies As New List(Of String)
        Dim allReplies As New ManualResetEvent(False)
        Dim client As New TcpCommClient(Sub(bytes, channel, last)
                                            ' Replies may arrive on another thread, so the list is
                                            ' locked, and the third reply releases the wait.
                                            SyncLock replies
                                                replies.Add(channel & "|" & Encoding.UTF8.GetString(bytes))
                                                If replies.Count = 3 Then allReplies.Set()
                                            End SyncLock
                                        End Sub, Nothing)
        Try
            ' A socket is connected first and handed to the client, which then uses it for the
            ' exchange.
            Dim socket As New TcpClient()
            socket.Connect(IPAddress.Loopback, port)
            client.Connect(IPAddress.Loopback, port, socket)
            client.SendBytes(Encoding.UTF8.GetBytes("{""command"":""hello""}"), 1)
            client.SendBytes(Encoding.UTF8.GetBytes("fail"), 3)
            client.SendBytes(Encoding.UTF8.GetBytes("second"), 6)
            Assert.True(allReplies.WaitOne(5000))
            ' The failed middle request still answers in its place, so the order matches the order
            ' of the sends.
            Assert.Equal({"1|" & port & ":{""COMMAND"":""HELLO""}", "255|error InvalidOperationException : no handler", "6|" & port & ":SECOND"}, replies.ToArray())
        Finally
            ' In Finally, so both ends stop even when an assert fails.
            client.StopRunning()
            listener.StopListener()
        End Try
    End Sub

End Class
