Imports System.Net.Sockets
Imports System.Threading

Public Class MailTests

    ''' <summary>Takes one SMTP conversation on a loopback port and keeps the message text.</summary>
    Private Shared Function ReceiveOneMail(listener As TcpListener) As Task(Of String)
        ' Accepts a single connection, so one listener serves one send. It replies 250 to every
        ' command and, after DATA, collects lines until the lone dot. The collected text is
        ' returned once QUIT arrives or the client closes.
        Return Task.Run(Function()
                            Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                                Dim reader As New IO.StreamReader(stream), writer As New IO.StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                                Dim message As New Text.StringBuilder
                                writer.WriteLine("220 test")
                                Do
                                    Dim line As String = reader.ReadLine()
                                    ' A closed connection makes ReadLine return Nothing, which
                                    ' ends the loop just as QUIT does.
                                    If line Is Nothing OrElse line.StartsWith("QUIT") Then Exit Do
                                    If line.StartsWith("DATA") Then
                                        writer.WriteLine("354 go on")
                                        Do
                                            line = reader.ReadLine()
                                            ' The terminating dot line is not kept in the message.
                                            If line = "." Then Exit Do
                                            message.AppendLine(line)
                                        Loop
                                    End If
                                    writer.WriteLine("250 ok")
                                Loop
                                writer.WriteLine("221 bye")
                                Return message.ToString()
                            End Using
                        End Function)
    End Function

    <Fact>
    Public Sub TestMailIsSentThroughTheConfiguredServer()
        ' Port 0 lets the system pick a free loopback port, which the job reads back from
        ' LocalEndpoint.
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        ' The receiving task starts before Send so that the one conversation is captured.
        Dim received As Task(Of String) = ReceiveOneMail(listener)
        Dim job As New Email.EmailSendJob("Hub Manager", "hub@test.invalid", {"Test User <user@test.invalid>"}.ToList(), "Hub Manager", "hub@test.invalid",
                                          New List(Of String), New List(Of String), "Test mail", "It works.", String.Empty, ResourceStrings.GetString(-96002772), "tests",
                                          "127.0.0.1", CType(listener.LocalEndpoint, Net.IPEndPoint).Port, False, String.Empty, String.Empty, String.Empty, 10, 0, Nothing, False)
        ' Send must report success, and the receiver must finish within 10 seconds before its text
        ' is checked.
        Assert.True(job.Send(0, True))
        Assert.True(received.Wait(10000))
        listener.Stop()
        ' The captured DATA section must hold the subject header, the recipient address and the
        ' body.
        Assert.Contains("Subject: Test mail", received.Result)
        Assert.Contains("<user@test.invalid>", received.Result)
        Assert.Contains("It works.", received.Result)
    End Sub

End Class
