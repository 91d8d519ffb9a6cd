' Wraps one outgoing request: the message object, the request channel, whether a reply is awaited
' and the reply channel. send serializes the object to JSON, registers a ServerResponse in the
' module's pending list, writes the bytes through the shared TCP client and blocks on the
' response's event until HandleIncomingData signals it or the timeout passes. sendWithErrorHandler
' wraps send, turns failures into RecoverableException, optionally after a message box, and
' deserializes the reply text into T.
Imports System.Net.Sockets
Imports Newtonsoft.Json

Partial Public Module ServerCommunication
    Public Class ServerMessage(Of T As Class)
        ''' <summary>
        ''' The channel used both ways when only a message is given.
        ''' </summary>
        Private Shared defaultResponseChannel As Integer = 6
        Private _messageToSend As Object
        Private _requestChannel As Integer
        Private _responseRequired As Boolean
        Private _responseChannel As Integer
        ''' <summary>
        ''' Leaves no message and no awaited reply, with both channels set to 0.
        ''' </summary>
        Public Sub New()
            SetMessage(Nothing)
            SetRequestChannel(0)
            SetResponseRequired(False)
            SetResponseChannel(0)
        End Sub
        Public Sub New(ByVal messageToSend As Object)
            SetMessage(messageToSend)
            SetRequestChannel(defaultResponseChannel)
            SetResponseRequired(True)
            SetResponseChannel(defaultResponseChannel)
        End Sub
        ''' <summary>
        ''' Uses the one given channel for both the request and the reply.
        ''' </summary>
        Public Sub New(ByVal messageToSend As Object, ByVal requestChannel As Integer)
            SetMessage(messageToSend)
            SetRequestChannel(requestChannel)
            SetResponseRequired(True)
            SetResponseChannel(requestChannel)
        End Sub
        Public Sub New(ByVal messageToSend As Object, ByVal requestChannel As Integer, ByVal responseRequired As Boolean, ByVal responseChannel As Integer)
            SetMessage(messageToSend)
            SetRequestChannel(requestChannel)
            SetResponseRequired(responseRequired)
            SetResponseChannel(responseChannel)
        End Sub
        Friend Function GetMessage() As Object
            Return _messageToSend
        End Function
        Friend Sub SetMessage(ByVal e As Object)
            _messageToSend = e
        End Sub
        Friend Function GetRequestChannel() As Integer
            Return _requestChannel
        End Function
        Friend Sub SetRequestChannel(ByVal e As Integer)
            _requestChannel = e
        End Sub
        Friend Function IsResponseRequired() As Boolean
            Return _responseRequired
        End Function
        Friend Sub SetResponseRequired(ByVal e As Boolean)
            _responseRequired = e
        End Sub
        Friend Function GetResponseChannel() As Integer
            Return _responseChannel
        End Function
        Friend Sub SetResponseChannel(ByVal e As Integer)
            _responseChannel = e
        End Sub
        ''' <summary>
        ''' When True, send logs the full serialized request at INFO level.
        ''' </summary>
        Public Property enableExtraLogging As Boolean = False
        Public Function send() As ServerResponse
            ' The timeout in whole seconds, used in the error text; the default of 30000 ms gives
            ' 30.
            Dim c As Integer = CInt(responseWaitTimeout / 1000)
            Dim responseTimeout As Integer = responseWaitTimeout

            ' Allow the settings timeout to override the defaults in this function, if available
            Try
                ' A positive setting overrides both values, so 45 gives c = 45 and a 45000 ms
                ' wait; any failure while reading it keeps the defaults.
                If Settings.getValue(ResourceStrings.GetString(852999673)) > 0 Then
                    c = Settings.getValue(ResourceStrings.GetString(852999673))
                    responseTimeout = c * 1000
                End If
            Catch
            End Try


            ' Check to see if the TcpClient has been opened
            If theTcpClient Is Nothing OrElse Not (theTcpClient.isClientRunning()) Then
                ' A client that exists but is not running is reopened; no client at all means no
                ' connection was ever made, so send fails.
                If theTcpClient IsNot Nothing Then
                    theTcpClient.reopenTcpClientToServer()
                Else
                    Throw New ServerCommunicationException(ResourceStrings.GetString(852999575))
                End If
            End If

            Dim pendingResponse As ServerResponse = Nothing
            Try
                Dim serializedMessage As String = JsonConvert.SerializeObject(GetMessage(), DisplayDefaults.JsonSettings)
                pendingResponse = New ServerResponse(GetResponseChannel())

                ' The entry is registered before the bytes go out, so a reply that arrives at once
                ' still finds it.
                serverResponses.Add(pendingResponse)
                If enableExtraLogging Then
                    AppLogger.Log(AppLogger.LogLevel.INFO, ResourceStrings.GetString(852999450) & serializedMessage, 0, 0, 0)
                End If
                If IsResponseRequired() Then
                    ' ServerResponse creates its event already signalled, so without this Reset
                    ' the WaitOne below would return at once.
                    pendingResponse.responseReceivedEvent.Reset()
                End If
                theTcpClient.SendBytes(UtilityHelpers.EncodeUtf8(serializedMessage), GetRequestChannel())

                ' Do we need to wait for a response? If so, wait
                If IsResponseRequired() Then
                    ' A wait that ends by timeout counts as no reply, even when part of the
                    ' reply has already arrived.
                    Dim replyComplete As Boolean = pendingResponse.responseReceivedEvent.WaitOne(responseTimeout)
                    serverResponses.Remove(pendingResponse)

                    ' A timeout or a missing reply both give the timeout error, carrying the
                    ' number of seconds in c.
                    If Not replyComplete OrElse Not pendingResponse.responseReceived Then
                        Throw New ServerCommunicationException(ResourceStrings.GetString(852999457) & c & ResourceStrings.GetString(852999192))
                    End If
                    If pendingResponse.errorOccurred Then
                        Throw New ServerCommunicationException(ResourceStrings.GetString(852999179) & pendingResponse.errorMessage)
                    End If
                End If

                ' When no reply is required, the response comes back straight after sending, with
                ' responseReceived still False.
                Return pendingResponse
            Catch ex As JsonSerializationException
                Throw New ServerCommunicationException(ResourceStrings.GetString(853001051))
            Finally
                ' List.Remove returns False for an absent item, so this line also covers exits by
                ' exception where the earlier Remove never ran.
                If pendingResponse IsNot Nothing Then serverResponses.Remove(pendingResponse)
            End Try

        End Function


        ' Send with top-level errorhandling
        Public Function sendWithErrorHandler(ByVal showErrorMessages As Boolean) As T
            Dim response As ServerResponse = Nothing
            Dim message As T = Nothing
            Try
                Cursor.Current = Cursors.WaitCursor
                response = send()
                Cursor.Current = Cursors.Arrow
                ' A reply that was not awaited counts as an error here, so a message built without
                ' a required reply always ends in a RecoverableException from this method.
                If response.responseReceived = False Then response.errorOccurred = True
            Catch e As ServerCommunicationException
                ' Both branches throw: with showErrorMessages the text goes to a message box and
                ' the exception carries no message, otherwise the text goes into the exception.
                If showErrorMessages Then
                    Cursor.Current = Cursors.Arrow
                    MessageBox.Show(ResourceStrings.GetString(852993773) & e.Message, ResourceStrings.GetString(852993573), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    Throw New RecoverableException(ResourceStrings.GetString(852993773) & e.Message)
                End If
                Throw New RecoverableException()
            Catch ex As SocketException
                If showErrorMessages Then
                    Cursor.Current = Cursors.Arrow
                    MessageBox.Show(ResourceStrings.GetString(852993773) & ex.Message, ResourceStrings.GetString(852993573), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else
                    Throw New RecoverableException(ResourceStrings.GetString(852993773) & ex.Message)
                End If
                Throw New RecoverableException()
            Finally
                Cursor.Current = Cursors.Arrow
            End Try

            ' Errors created here are not socket issues but higher up request issues
            If response.errorOccurred Then
                Throw New RecoverableException()
            End If

            ' Parsing expects message to hold reply text; a failed conversion or parse returns
            ' Nothing instead of throwing.
            Try
                ' Deserialize message
                message = JsonConvert.DeserializeObject(Of T)(CStr(response.message), DisplayDefaults.JsonSettings)
            Catch
                ' Catch deserialization errors if the object is invalid
            End Try
            Return message
        End Function

    End Class
End Module
