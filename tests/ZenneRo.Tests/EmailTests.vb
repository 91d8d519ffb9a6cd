Imports System.Net
Imports System.Net.Sockets
Imports System.IO

Public Class EmailTests

    Public Sub New()
        TestSettings.UseEventLog()
    End Sub

    ''' <summary>A one-message SMTP listener on loopback: answers the dialogue and keeps what came after DATA.</summary>
    Private NotInheritable Class LoopbackSmtp
        ''' <summary>
        ''' Port 0 lets the operating system pick a free loopback port, which is read back once
        ''' Start has bound it.
        ''' </summary>
        Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
        ''' <summary>
        ''' The task runs Serve and holds the text received after DATA. Serve accepts exactly one
        ''' client.
        ''' </summary>
        Private ReadOnly worker As Threading.Tasks.Task(Of String)
        Friend ReadOnly Port As Integer
        ''' <summary>
        ''' Filled on the worker thread. The test reads it only after Message() has waited on the
        ''' worker, so every command is in the list by then.
        ''' </summary>
        Friend ReadOnly Commands As New List(Of String)

        Friend Sub New()
            listener.Start()
            Port = CType(listener.LocalEndpoint, IPEndPoint).Port
            worker = Threading.Tasks.Task.Run(Function() Serve())
        End Sub

        Private Function Serve() As String
            ' AutoFlush sends each reply before the next read, and CRLF line endings match the
            ' SMTP dialogue.
            Using client = listener.AcceptTcpClient(), stream = client.GetStream(), reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                writer.WriteLine("220 loopback")
                Dim data As New Text.StringBuilder
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Commands.Add(line)
                    ' Only the first word counts, so "MAIL FROM:<x>" and "RCPT TO:<x>" fall to
                    ' Case Else and get "250 ok". Any verb not listed is accepted.
                    Dim verb = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "EHLO", "HELO" : writer.WriteLine("250 loopback")
                        Case "DATA"
                            writer.WriteLine("354 go on")
                            ' Message lines are collected until a line holding only "." arrives.
                            Do
                                Dim d = reader.ReadLine()
                                If d = "." Then Exit Do
                                data.AppendLine(d)
                            Loop
                            writer.WriteLine("250 queued")
                        Case "QUIT"
                            writer.WriteLine("221 bye")
                            Exit Do
                        Case Else : writer.WriteLine("250 ok")
                    End Select
                Loop
                ' Stopped after QUIT or a closed connection, so no second session is ever
                ' accepted.
                listener.Stop()
                Return data.ToString()
            End Using
        End Function

        Friend Function Message() As String
            ' Waits up to 10 seconds. On timeout it returns Nothing, so the asserts that follow
            ' fail instead of hanging.
            Return If(worker.Wait(10000), worker.Result, Nothing)
        End Function
    End Class

    ' Job: a queued e-mail (as EmailDispatcher.getItemList builds it) is sent through the configured
    ' SMTP server.
    <Fact>
    Public Sub QueuedEmail_IsSentToSmtpServer()
        Dim smtp As New LoopbackSmtp()
        Dim attachment = Path.GetTempFileName()
        File.WriteAllText(attachment, "po-lines")
        Dim item As New Email.EmailDispatch("PO", "buyer@example.test", New List(Of String) From {"supplier@example.test"}, "Purchase order 42", "<p>Please supply</p>",
            New List(Of String) From {"cc@example.test"}, New List(Of String), "reply@example.test", "Buyer", "Supplier", "127.0.0.1", "", "", smtp.Port, False,
            "", "", "", 1, 0, New List(Of String) From {attachment}, False)
        item.setKeyID(7)

        Assert.True(item.sendEmail(0, False))

        ' Called before the Commands asserts, because the wait is what guarantees the session has
        ' finished.
        Dim message = smtp.Message()
        Assert.Contains("MAIL FROM:<buyer@example.test>", smtp.Commands)
        Assert.Contains("RCPT TO:<supplier@example.test>", smtp.Commands)
        Assert.Contains("RCPT TO:<cc@example.test>", smtp.Commands)
        Assert.Contains("Subject: Purchase order 42", message)
        ' The regex accepts the display name with or without quotes.
        Assert.Matches("Reply-To: ""?Buyer""? <reply@example.test>", message)
        Assert.Contains("<p>Please supply</p>", message)
        ' The attachment is expected in base64, so the encoded form of "po-lines" must appear in
        ' the raw message.
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("po-lines")), message)
        Assert.Equal("PO", item.getItemType())
        Assert.Equal(7, item.getKeyID())
    End Sub

    <Fact>
    Public Sub SendEmail_NoServerListening_ReturnsFalse()
        ' The port is bound and then released, so nothing listens on it when the send is tried.
        Dim unused As New TcpListener(IPAddress.Loopback, 0)
        unused.Start()
        Dim port = CType(unused.LocalEndpoint, IPEndPoint).Port
        unused.Stop()
        Dim item As New Email.EmailDispatch("", "a@example.test", New List(Of String) From {"b@example.test"}, "s", "b", Nothing, Nothing, Nothing, Nothing, Nothing,
            "127.0.0.1", "", "", port, False, "", "", "", 0, 0, Nothing, False)

        ' The two entry points report the same connection failure differently: Send returns False,
        ' while sendEmail throws.
        Assert.False(item.Send(0, True))
        Assert.ThrowsAny(Of Exception)(Function() item.sendEmail(0, True))
    End Sub
End Class
