Imports System.Net.Mail
Imports System.Threading

Partial Friend Module Email

    ''' <summary>
    ''' Both callers fill the constructor by position as: sender name, sender address, recipients,
    ''' reply name, reply address, cc, bcc, subject, body, attachment, send method, source
    ''' application, server, port, SSL, user, password, temporary folder, timeout (seconds),
    ''' retries, extra items and whether the body is HTML. The fields keep the constructor's
    ''' parameter names.
    ''' </summary>
    Partial Friend NotInheritable Class EmailSendJob

        ''' <summary>
        ''' Gathers the address lists (recipients, cc, bcc) given so far; a missing list is empty.
        ''' </summary>
        Private Sub CollectAddressLists()
            status = 0
            messageParts = New List(Of List(Of String)) From {If(recipients, New List(Of String)), If(ccList, New List(Of String)), If(bccList, New List(Of String))}
        End Sub

        ''' <summary>
        ''' Sends the message now when synchronous, else on a thread of its own, and then returns
        ''' True at once. A failed send leaves status at -1.
        ''' </summary>
        Friend Function Send(ByVal sendMode As Integer, ByVal synchronous As Boolean) As Boolean
            If synchronous Then Return TrySend()
            sendThread = New Thread(Sub() TrySend()) With {.IsBackground = True}
            sendThread.Start()
            Return True
        End Function

        Private Function TrySend() As Boolean
            For attempt As Integer = 0 To Math.Max(0, retries)
                Try
                    If sendMethod = ResourceStrings.GetString(-96003031) Then
                        SendThroughRelay()
                    Else
                        SendThroughSmtp()
                    End If
                    status = 1
                    Return True
                Catch ex As Exception
                    status = -1
                    If attempt = Math.Max(0, retries) Then Throw
                End Try
            Next
            Return False
        End Function

        Private Sub SendThroughSmtp()
            Using message As New MailMessage()
                message.From = New MailAddress(senderAddress, senderName)
                For Each recipient As String In messageParts(0)
                    message.To.Add(recipient)
                Next
                For Each recipient As String In messageParts(1)
                    message.CC.Add(recipient)
                Next
                For Each recipient As String In messageParts(2)
                    message.Bcc.Add(recipient)
                Next
                If Not String.IsNullOrEmpty(replyAddress) Then message.ReplyToList.Add(New MailAddress(replyAddress, replyName))
                message.Subject = subject
                message.Body = body
                message.IsBodyHtml = isHtml
                If Not String.IsNullOrEmpty(attachment) Then message.Attachments.Add(New Attachment(attachment))
                Using client As New SmtpClient(server, portNumber)
                    client.EnableSsl = useSsl
                    If timeoutSeconds > 0 Then client.Timeout = timeoutSeconds * 1000
                    If Not String.IsNullOrEmpty(userName) Then client.Credentials = New Net.NetworkCredential(userName, password)
                    client.Send(message)
                End Using
            End Using
        End Sub

        Private Sub SendThroughRelay()
            Dim theEmail As New PostmarkEmailTO With {.fromName = senderName, .fromEmailAddress = senderAddress, .toEmailAddressList = String.Join(",", messageParts(0)),
                .subject = subject, .html = body, .attachments = New List(Of PostmarkAttachment), .sourceApp = sourceApp}
            Dim response As SendPostmarkEmailResponse = SendPostmarkEmail(theEmail)
            If response Is Nothing OrElse Not response.success Then Throw New AdvantageCommonCode.RecoverableException(If(response Is Nothing, String.Empty, response.message))
        End Sub

    End Class

End Module
