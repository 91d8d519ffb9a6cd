Imports System.Net.Mail

Partial Module Email

	''' <summary>
	''' The sending half of EmailDispatch: PrepareMessage builds the message from the first group of
	''' constructor values, as the queue reader (EmailDispatcher.getItemList) hands them on: item type,
	''' sender address, recipients, subject, HTML body, CC list, BCC list, reply-to address and name,
	''' attachment files. Send and sendEmail deliver it through the SMTP server, port, SSL flag and
	''' password read from the mail settings, with the sender address as the user name.
	''' </summary>
	Partial Friend NotInheritable Class EmailDispatch

		Private _message As MailMessage = Nothing
		Private _keyID As Integer

		Friend Function getItemType() As String
			Return _senderName
		End Function

		Friend Function getKeyID() As Integer
			Return _keyID
		End Function

		Friend Sub setKeyID(value As Integer)
			_keyID = value
		End Sub

		Private Sub PrepareMessage()
			_message = New MailMessage()
			_message.From = New MailAddress(_senderAddress)
			For Each r In _recipients
				_message.To.Add(r)
			Next
			If _ccList IsNot Nothing Then
				For Each r In _ccList
					_message.CC.Add(r)
				Next
			End If
			If _bccList IsNot Nothing Then
				For Each r In _bccList
					_message.Bcc.Add(r)
				Next
			End If
			' The direct path (DispatchEmail) hands a log database name on in this place, so only an
			' address becomes the reply-to.
			If _databaseName IsNot Nothing AndAlso _databaseName.Contains("@") Then
				_message.ReplyToList.Add(New MailAddress(_databaseName, _logTable))
			End If
			_message.Subject = _replyName
			_message.Body = _replyAddress
			_message.IsBodyHtml = True
			If _attachments IsNot Nothing Then
				For Each f In _attachments
					_message.Attachments.Add(New Attachment(f))
				Next
			End If
		End Sub

		''' <summary>
		''' Sends at once when waitForResult is set and returns whether the message went; otherwise
		''' sends on a worker thread and returns True.
		''' </summary>
		Friend Function Send(databaseSource As Integer, waitForResult As Boolean) As Boolean
			If waitForResult Then
				Return sendEmail(databaseSource, False)
			End If
			_worker = New Threading.Thread(Sub() sendEmail(databaseSource, False))
			_worker.Start()
			Return True
		End Function

		''' <summary>
		''' Returns True once the server has accepted the message. A failure is logged and gives False,
		''' or is thrown on when rethrow is set.
		''' </summary>
		Friend Function sendEmail(orgConnID As Integer, rethrow As Boolean) As Boolean
			Try
				Using client As New SmtpClient(_server, If(_port > 0, _port, 25))
					client.EnableSsl = _useSsl
					If Not String.IsNullOrEmpty(_password) Then
						client.Credentials = New Net.NetworkCredential(_senderAddress, _password)
					End If
					client.Send(_message)
				End Using
				_status = 1
				Return True
			Catch ex As Exception
				_status = -1
				EventLogWriter.WriteLog(EventLogWriter.LogLevel.ERROR, ex.Message, 34002, 34, orgConnID)
				If rethrow Then Throw
				Return False
			End Try
		End Function

	End Class

End Module
