' Manages the single client-side TCP connection to the server. ConnectWithProgress stores the
' caller's library and version details, then ConnectByHostName or ScanForServer picks an address
' and port, connectToSpecificIPOnPort opens the socket and runs Handshake over it, and Disconnect
' stops the client. Module fields hold the shared state: the TCP client, the last good address and
' port, the caller's version settings and the list of pending ServerResponse objects. Requests go
' out through ServerMessage.send, which registers a ServerResponse in that list;
' HandleIncomingData, passed to the TCP client as its receive callback, fills the matching entries
' and signals their events. ConnectWithProgress must run first, because it supplies the library
' that creates the TCP client and it creates the pending-response list.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

<ClassInterface(ClassInterfaceType.AutoDual), ComVisible(True)>
Partial Public Module ServerCommunication

    ''' <summary>
    ''' True only after ConnectWithProgress completes a connection; the start of each
    ''' ConnectWithProgress and every Disconnect clear it, and IsConnected reports it.
    ''' </summary>
    Private iamServerCommunication As Boolean
    ''' <summary>
    ''' The registration key passed to ConnectWithProgress; checkForUpdate uses it for the update
    ''' lookup and for the product name.
    ''' </summary>
    Private companyReg As String
    Private _advantageAppName As String
    ''' <summary>
    ''' The lowest server version Handshake accepts; a value of zero or less turns the check off.
    ''' </summary>
    Private _minimumServerVersion As Integer
    ''' <summary>
    ''' Sent to the server in the handshake and parsed by isNewServerVersionTooNew; one particular
    ''' resource-string value skips the caller-version check.
    ''' </summary>
    Private _callerApplicationVersion As String

    ' TCP/IP connection points
    Private theTcpClient As TcpCommClient = Nothing
    ''' <summary>
    ''' The address and port of the last successful handshake, set by connectToSpecificIPOnPort and
    ''' tried first by ScanForServer.
    ''' </summary>
    Private theIPAddress As IPAddress = Nothing
    Private theServerPort As Integer = 0

    ' Response timeout
    Public responseWaitTimeout As Integer = 30000 '30 seconds = 30000

    ''' <summary>
    ''' Requests that are awaiting replies: send adds and removes entries and HandleIncomingData
    ''' fills them, so the list must exist before either runs, which ConnectWithProgress ensures.
    ''' </summary>
    Private serverResponses As List(Of ServerResponse) = Nothing

    Private _myAdvantageCommonCodeLibrary As AdvantageCommonCodeLibrary = Nothing ' holds the library object passed in on connection to the server (so that it can be accessed when responses are received back).

    Private Function getServerCommunicationState() As Boolean
        Return iamServerCommunication
    End Function

    Private Sub setServerCommunicationState(ByVal e As Boolean)
        iamServerCommunication = e
    End Sub

    Friend Function IsConnected() As Boolean
        Return getServerCommunicationState()
    End Function

    Private Sub SetConnected(ByVal e As Boolean)
        setServerCommunicationState(e)
    End Sub

    ''' <summary>
    ''' Returns the library stored by ConnectWithProgress, or Nothing before the first call.
    ''' </summary>
    Friend Function GetLibrary() As AdvantageCommonCodeLibrary
        Return _myAdvantageCommonCodeLibrary
    End Function

    ' CONNECTION ROUTINES
    ''' <summary>
    ''' Connects to the server, reporting progress on the given progress bar and label.
    ''' If the connection is not necessary and fails, the user is offered a form to locate the server manually.
    ''' Throws a RecoverableException when the connection cannot be made, otherwise returns a ConnectionInformation object.
    ''' </summary>
    Friend Function ConnectWithProgress(necessary As Boolean, ByRef cc As AdvantageCommonCodeLibrary, regKey As String, advantageAppName As String, minimumServerVersion As Integer, callerApplicationVersion As String, ByRef theProgressBar As ProgressBar, ByRef progressLabel As Label, parentForm As Form) As ServerCommunication.ConnectionInformation
        ' Checked before any state changes, so an invalid library leaves the earlier settings in
        ' place.
        If cc Is Nothing OrElse Not cc.isValid() Then Throw New FatalException(ResourceStrings.GetString(852984789))
        _myAdvantageCommonCodeLibrary = cc
        companyReg = regKey
        _advantageAppName = advantageAppName
        _minimumServerVersion = minimumServerVersion
        _callerApplicationVersion = callerApplicationVersion
        Dim connection As New ServerCommunication.ConnectionInformation()
        connection._connected = False
        iamServerCommunication = False
        ' Created once and kept across reconnects, so entries from earlier sends stay in the same
        ' list.
        If serverResponses Is Nothing Then serverResponses = New List(Of ServerResponse)
        Dim callerIsTooNew As Boolean = False
        Dim callerIsTooOld As Boolean = False
        UiHelpers.UpdateProgress(20, ResourceStrings.GetString(853001002), theProgressBar, progressLabel, parentForm)
        Dim errMsg As String = Nothing
        ' The two version catches must stay above the ServerCommunicationException catch because
        ' both types derive from it; placed below it, they would never be reached.
        Try
            Cursor.Current = Cursors.WaitCursor
            AppLogger.Log(AppLogger.LogLevel.TRACE, ResourceStrings.GetString(853000908), 0, 0, 0)

            ' Either returns a connected result or throws, so reaching the next line means an open
            ' client or a successful handshake.
            connection = ConnectByHostName()
            UiHelpers.UpdateProgress(30, ResourceStrings.GetString(853000856), theProgressBar, progressLabel, parentForm)

            Cursor.Current = Cursors.Arrow
            iamServerCommunication = True
        Catch e_tooNew As CallerTooNewException
            ' With necessary True, every failure becomes a RecoverableException at once; otherwise
            ' the text is kept in errMsg for the manual-location dialog.
            If necessary Then
                Throw New RecoverableException(ResourceStrings.GetString(853000881))
            Else
                errMsg = e_tooNew.Message
                UiHelpers.UpdateProgress(0, ResourceStrings.GetString(853000805) & e_tooNew.Message, theProgressBar, progressLabel, parentForm)
                Cursor.Current = Cursors.Arrow
                callerIsTooNew = True
            End If
        Catch e_tooOld As CallerTooOldException
            If necessary Then
                Throw New RecoverableException(ResourceStrings.GetString(853000708))
            Else
                errMsg = e_tooOld.Message
                UiHelpers.UpdateProgress(0, ResourceStrings.GetString(853000805) & e_tooOld.Message, theProgressBar, progressLabel, parentForm)
                Cursor.Current = Cursors.Arrow
                callerIsTooOld = True
            End If
        Catch e As ServerCommunicationException
            If necessary Then
                Throw New RecoverableException(ResourceStrings.GetString(853000682) & e.ToString)
            Else
                errMsg = e.Message
                UiHelpers.UpdateProgress(0, ResourceStrings.GetString(853000805) & e.Message, theProgressBar, progressLabel, parentForm)
                Cursor.Current = Cursors.Arrow
            End If
        Catch ex As SocketException
            If necessary Then
                Throw New RecoverableException(ResourceStrings.GetString(853000682) & ex.ToString)
            Else
                ' A socket error whose message starts with this resource text gets a replacement
                ' message built from the configured host and port settings.
                If ex.Message.StartsWith(ResourceStrings.GetString(853000557)) Then
                    errMsg = ResourceStrings.GetString(853000412) & Settings.getValue(ResourceStrings.GetString(853000428)) & ResourceStrings.GetString(853000383) & CStr(Settings.getNumericValue(ResourceStrings.GetString(853000364))) & ResourceStrings.GetString(852989109)
                Else
                    errMsg = ex.Message
                End If
                UiHelpers.UpdateProgress(0, ResourceStrings.GetString(852992384), theProgressBar, progressLabel, parentForm)
                Cursor.Current = Cursors.Arrow
            End If
        Catch ex As Exception
            If necessary Then
                Throw New RecoverableException(ResourceStrings.GetString(853000682) & ex.ToString)
            Else
                errMsg = ex.Message
                UiHelpers.UpdateProgress(0, ResourceStrings.GetString(852992384), theProgressBar, progressLabel, parentForm)
                Cursor.Current = Cursors.Arrow
            End If
        End Try

        ' This block is reached without a connection only when necessary is False, because every
        ' catch above throws when necessary is True.
        If Not connection._connected Then
            Try
                Disconnect(_myAdvantageCommonCodeLibrary)
                ' The RecoverableExceptions thrown here, and the one from a cancelled dialog, are
                ' caught below and rethrown wrapped in a new RecoverableException.
                If callerIsTooOld Then
                    Throw New RecoverableException(ResourceStrings.GetString(853000268))
                ElseIf callerIsTooNew Then
                    Throw New RecoverableException(ResourceStrings.GetString(853000225))
                Else
                    If Not necessary Then 'Offer to try and locate the server manually
                        useOldServer(errMsg)
                        ' The result is marked connected once the dialog closes without Cancel,
                        ' while iamServerCommunication stays False and the company number stays 0.
                        connection._connected = True
                        If Not parentForm Is Nothing Then parentForm.Refresh()
                    End If
                End If

            Catch ex As Exception
                AppLogger.Log(AppLogger.LogLevel.ERROR, ResourceStrings.GetString(853002220) & ex.ToString, 0, 0, 0)
                If Not necessary Then
                    MessageBox.Show(ResourceStrings.GetString(853002168), ResourceStrings.GetString(852992384), MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                ' Any failure in this block reaches the caller as a RecoverableException, after it
                ' is logged and, when necessary is False, shown in a message box.
                Throw New RecoverableException(ResourceStrings.GetString(853000682) & ex.ToString)
            End Try
        End If
        Return connection
    End Function

    ''' <summary>
    ''' Wherever you want a connection to the server to end, call this.
    ''' It will close the TCP/IP link and clean up.
    ''' </summary>
    ''' <param name="cc"></param>
    ''' 
    Friend Sub Disconnect(ByRef cc As AdvantageCommonCodeLibrary)
        ' The same library check as ConnectWithProgress; the theTcpClient reference is kept, so a
        ' later send finds the client not running and reopens it instead of failing.
        If cc Is Nothing OrElse Not cc.isValid() Then Throw New FatalException(ResourceStrings.GetString(852984789))

        If theTcpClient IsNot Nothing Then
            theTcpClient.StopRunning()
        End If
        iamServerCommunication = False
    End Sub

    ''' <summary>
    ''' Presents the user with a form allowing them to indicate the location of the server.
    ''' </summary>
    ''' <param name="msg">the reason, e.g. "failed to connect to server"</param>
    Private Sub useOldServer(ByVal msg As String)
        ' Any dialog result other than Cancel returns normally and the caller treats the
        ' connection as made; Cancel throws a RecoverableException with no message.
        Dim serverConnection As New FrmServerConnection()
        serverConnection.ShowError(msg)
        Dim result As DialogResult = serverConnection.ShowDialog()
        If result = DialogResult.Cancel Then
            Throw New RecoverableException()
        End If
    End Sub

    ' Connect to the server using the configured host name
    Friend Function ConnectByHostName() As ConnectionInformation
        Dim connection As New ConnectionInformation
        AppLogger.Log(AppLogger.LogLevel.TRACE, ResourceStrings.GetString(853001914) & Settings.getValue(ResourceStrings.GetString(853000428)), 0, 0, 0)
        ' A client that is still connected is reused as it is, with no DNS lookup and no
        ' handshake.
        If theTcpClient Is Nothing OrElse Not theTcpClient.isTcpClientConnected() Then
            ' Look up hostname to obtain IP address
            Dim addressList As IPAddress() = getServerAddresses()

            ' Try connecting to each IP in the list according to the port specified in the settings
            Dim firstPortToTry As Integer = 0
            ' If the primary port setting cannot be read as a number, a second setting supplies
            ' the port.
            Try
                firstPortToTry = Settings.getNumericValue(ResourceStrings.GetString(853000364))
            Catch
                firstPortToTry = Settings.getNumericValue(ResourceStrings.GetString(853001799))
            End Try

            ' Addresses are tried in DNS order and the first successful handshake wins;
            ' connectToSpecificIPOnPort rethrows its errors, so an exception on one address ends
            ' the loop and later addresses are not tried.
            For Each thisIP As IPAddress In addressList
                connection = connectToSpecificIPOnPort(thisIP, firstPortToTry)
                If connection._connected Then
                    Exit For
                End If
            Next
            If Not connection._connected Then
                AppLogger.Log(AppLogger.LogLevel.TRACE, ResourceStrings.GetString(853001855), 0, 0, 0)
                ' Constructing this exception also stops the shared TCP client.
                Throw New ServerCommunicationException(ResourceStrings.GetString(853001757))
            End If
        Else
            ' The reused client gives a result with company number 0, because no handshake runs on
            ' this path.
            connection._connected = True
        End If
        AppLogger.Log(AppLogger.LogLevel.TRACE, ResourceStrings.GetString(853001609), 0, 0, 0)
        Return connection

    End Function

    Private Function getServerAddresses() As IPAddress()
        ' GetHostEntry throws a SocketException when the name cannot be resolved; the list can
        ' hold both IPv4 and IPv6 addresses.
        Dim host As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(Settings.getValue(ResourceStrings.GetString(853000428)))
        AppLogger.Log(AppLogger.LogLevel.TRACE, ResourceStrings.GetString(853001635) + host.HostName + ResourceStrings.GetString(852996375), 0, 0, 0)
        Return host.AddressList
    End Function

    ' Try to reconnect and ensure the ports are up + running
    Friend Function ScanForServer() As ServerCommunication.ConnectionInformation
        Dim connection As New ConnectionInformation

        ' Attempt to use the known server IP and port
        If theIPAddress IsNot Nothing Then
            ' Only socket errors are swallowed here; a failed handshake still propagates out of
            ' the scan.
            Try
                connection = connectToSpecificIPOnPort(theIPAddress, theServerPort)
            Catch ex As SocketException
            End Try
        End If

        ' If that fails, do a fresh DNS lookup
        If Not connection._connected Then
            Dim addressList As IPAddress() = getServerAddresses()
            Dim port As Integer
            AppLogger.Log(AppLogger.LogLevel.TRACE, ResourceStrings.GetString(853001546), 0, 0, 0)
            ' Scans 22 ports, 8250 to 8271 inclusive, trying every address on one port before
            ' moving to the next; with two addresses and the server on the second one at 8252,
            ' five attempts fail before the sixth succeeds.
            For port = 8250 To 8271
                For Each thisIP As IPAddress In addressList
                    Try
                        connection = connectToSpecificIPOnPort(thisIP, port)
                    Catch ex As SocketException
                    End Try
                    If connection._connected Then
                        ' Save the port we succeeded with
                        Settings.setValue(ResourceStrings.GetString(853000364), CStr(port))
                        ' The port just written to the primary port setting is persisted, so the
                        ' next ConnectByHostName starts there.
                        Settings.saveSettings()
                        Exit For
                    End If
                Next
                ' Exit For leaves only the inner address loop, so the port loop needs its own
                ' check.
                If connection._connected Then
                    Exit For
                End If
            Next
        End If

        Return connection
    End Function

    ''' <summary>
    ''' Opens a raw socket, hands it to a library-created TCP client whose receive callback is
    ''' HandleIncomingData, and runs Handshake over it; it returns a connected result, or an
    ''' unconnected one when the address family differs or the socket reports no connection, or it
    ''' throws.
    ''' </summary>
    Private Function connectToSpecificIPOnPort(theIP As IPAddress, portNo As Integer) As ConnectionInformation

        Dim connection As New ConnectionInformation
        Dim sendReceiveSocket As TcpClient = Nothing

        Try
            sendReceiveSocket = New TcpClient()
            ' An address whose family differs from the new socket's family is skipped by returning
            ' an unconnected result, so the caller moves on.
            If theIP.AddressFamily = sendReceiveSocket.Client.AddressFamily Then
                ' TcpClient.Connect throws a SocketException on refusal or timeout; the outer
                ' catch logs it, stops the client and rethrows it.
                sendReceiveSocket.Connect(theIP, portNo)
                If sendReceiveSocket.Connected Then
                    ' theTcpClient must be assigned before Handshake, because send and
                    ' HandleIncomingData use this module field; each attempt replaces the previous
                    ' client.
                    theTcpClient = _myAdvantageCommonCodeLibrary.createTcpClient(AddressOf HandleIncomingData)
                    theTcpClient.Connect(theIP, portNo, sendReceiveSocket)
                    AppLogger.Log(AppLogger.LogLevel.TRACE, ResourceStrings.GetString(853001577), 0, 0, 0)
                    Try

                        ' Connect to the server and be prepared for a version exception
                        AppLogger.Log(AppLogger.LogLevel.TRACE, ResourceStrings.GetString(853001530), 0, 0, 0)
                        Try
                            connection = Handshake()
                        Catch serverComsEx As ServerCommunicationException
                            Throw
                        End Try

                        AppLogger.Log(AppLogger.LogLevel.TRACE, ResourceStrings.GetString(853001436), 0, 0, 0)
                        connection._connected = True

                        ' Connection known to exist - save the details in case we lose the cable
                        theIPAddress = theIP
                        theServerPort = portNo

                        ' Returning from inside the Try still runs Finally, but because _connected
                        ' is True, nothing is closed.
                        Return connection
                    Catch ex As ServerVersionMismatchException
                        ' The mismatch becomes a ServerCommunicationException, whose constructor
                        ' stops the client, and the outer catch logs and rethrows it.
                        Throw New ServerCommunicationException(ResourceStrings.GetString(853001443))
                    End Try
                End If
            Else
                ' IP version mismatch
                Return connection
            End If
        Catch ex As Exception
            AppLogger.Log(AppLogger.LogLevel.ERROR, ResourceStrings.GetString(853001384) & ex.Message, 0, 0, 0)
            If theTcpClient IsNot Nothing Then theTcpClient.StopRunning()
            Throw
        Finally
            ' Covers exits that neither connect nor throw, such as a socket that reports no
            ' connection, so no half-open client or socket stays open.
            If Not connection._connected AndAlso theTcpClient IsNot Nothing Then
                theTcpClient.StopRunning()
            End If
            If Not connection._connected AndAlso sendReceiveSocket IsNot Nothing Then
                sendReceiveSocket.Close()
            End If
        End Try

        ' Reached only when Connect returned but the socket reports that it is not connected.
        AppLogger.Log(AppLogger.LogLevel.TRACE, ResourceStrings.GetString(853001335), 0, 0, 0)

        Return connection
    End Function

    ' Send a version control request to the server
    Friend Function Handshake() As ConnectionInformation
        ' Checks in order that the server accepted the request, that its version meets the minimum
        ' and that the caller version is allowed; the first check that fails throws.
        Dim requestMessage As ServerRequestMessage = New ServerRequestMessage()
        requestMessage.command = ResourceStrings.GetString(853001222)

        ' Set the version of the caller
        requestMessage.callerApplicationVersion = _callerApplicationVersion

        ' Licence numbers
        If Licencing.Licence.getLicence() IsNot Nothing AndAlso Licencing.Licence.getUser() IsNot Nothing AndAlso Licencing.Licence.getUser().emailAddress.ToString <> [String].Empty Then
            ' The licence is attached only when a licence and a user with a non-empty email
            ' address both exist; otherwise a warning is logged and the licence field stays empty.
            AppLogger.Log(AppLogger.LogLevel.TRACE, ResourceStrings.GetString(853001273) & Licencing.Licence.getUser().emailAddress, 0, 0, 0)
            requestMessage.licence = StringCipher.EncryptString(Licencing.Licence.getLicence().buildLicenceMessage(), True, True)
        Else
            AppLogger.Log(AppLogger.LogLevel.WARNING, ResourceStrings.GetString(853003222), 0, 0, 0)
        End If

        ' Request and reply both use channel 1, which HandleIncomingData parses straight into a
        ' ResponseMessage, so response.message is cast below rather than parsed again.
        Dim newMessage As New ServerMessage(Of ResponseMessage)(requestMessage, 1, True, 1)
        Cursor.Current = Cursors.WaitCursor
        ' send throws a ServerCommunicationException on a timeout or a reported error, and
        ' constructing that exception stops the TCP client.
        Dim response As ServerResponse = newMessage.send
        Cursor.Current = Cursors.Arrow
        Dim theResponseMessage As ResponseMessage = CType(response.message, ResponseMessage)
        Dim versionFromServer As Integer = theResponseMessage.version 'Server's version
        If Not theResponseMessage.operationSucceeded Then
            Throw New ServerCommunicationException(theResponseMessage.message)
        End If

        'Now, if we have a minimum version of the server, are we up-to-date ENOUGH?
        If _minimumServerVersion > 0 And versionFromServer < _minimumServerVersion Then
            ' Example: a minimum of 5 with a server reporting 4 throws here, and a minimum of 0
            ' disables the check.
            Throw New ServerCommunicationException(ResourceStrings.GetString(853003247))
        End If

        'Now check whether the CALLER is too old!
        If Not theResponseMessage.callerVersionAllowed And _callerApplicationVersion <> ResourceStrings.GetString(852993254) Then
            ' A caller major version above the server's gives CallerTooNewException; every other
            ' case, including a version string with fewer than three parts, gives
            ' CallerTooOldException.
            If isNewServerVersionTooNew(theResponseMessage.serverVersionMajor, theResponseMessage.serverVersionMinor) Then
                Throw New CallerTooNewException(ResourceStrings.GetString(853002993) & _advantageAppName & ResourceStrings.GetString(853002982))
            Else
                ' The update offer runs before the throw, so the user may see the update prompt
                ' while connecting.
                checkForUpdate()
                Throw New CallerTooOldException(ResourceStrings.GetString(853002993) & _advantageAppName & ResourceStrings.GetString(853002804))
            End If
        End If

        ' Return a partially complete ConnectionInformation object to the caller - it just want to check the company number
        Dim theResponse As New ConnectionInformation
        ' Only the company number is filled here; connectToSpecificIPOnPort sets _connected after
        ' this returns.
        theResponse._serverCompanyNumber = theResponseMessage.companyNumber

        Return theResponse
    End Function

    ' Check if the major version provided is older than the caller
    Private Function isNewServerVersionTooNew(serverVersionMajor As Integer, minorServerVersion As Integer) As Boolean
        Dim versionTooNew As Boolean = False
        Dim versionComponents() As String = _callerApplicationVersion.Split(".")

        ' The caller version needs at least three dot-separated parts, or the result is False; for
        ' example, caller 4.1.0 with server major 3 gives True and caller 4.1 gives False, and a
        ' non-numeric first part makes Integer.Parse throw.
        If UBound(versionComponents) >= 2 Then
            If Integer.Parse(versionComponents(0)) > serverVersionMajor Then
                versionTooNew = True
            End If
        End If

        Return versionTooNew
    End Function

    ' Look for the latest version and offer to install it
    Private Sub checkForUpdate()
        ' Only RecoverableException is swallowed, so the CallerTooOldException still follows,
        ' while any other exception escapes in its place.
        Try
            Dim aboutForm As FrmAbout = Nothing
            Dim updateResult As VersionChecking.UpdateCheckResult
            updateResult = VersionChecking.FetchLatestVersion(companyReg, _callerApplicationVersion, False, aboutForm)
            If updateResult.updateAvailable Then
                VersionChecking.ConfirmAndInstallUpdate(updateResult.theVersion, True, Licencing.Licence.getProductName(companyReg), ResourceStrings.GetString(853002587), Nothing, True)
            End If
        Catch ex As RecoverableException
        End Try
    End Sub

    ' Transfer the response received by the TCP client to the appropriate place in the appropriate ServerResponse object
    Friend Sub HandleIncomingData(ByVal receivedBytes() As Byte, ByVal channelNo As Integer, ByVal responseReceivedEventLast As Boolean)

        Dim tmpResponse As ServerResponse
        ' Each call carries one chunk, so a reply can arrive over several calls, with
        ' responseReceivedEventLast marking the final one.
        Dim receivedMessage As String = UtilityHelpers.DecodeUtf8(receivedBytes)
        Try
            Dim responseIndex As Integer = 0
            ' Every pending entry is visited, so any entry whose expected channel matches receives
            ' the chunk, and two pending requests on the same channel both get it.
            While responseIndex < serverResponses.Count
                tmpResponse = serverResponses(responseIndex)
                If tmpResponse IsNot Nothing Then
                    Select Case channelNo
                        ' Channel 255 carries send confirmations and errors and is handled after
                        ' the Select, so an entry that expects channel 255 never takes this data
                        ' as a reply.
                        Case 255
                        Case tmpResponse.expectedResponseChannel
                            tmpResponse.responseReceived = True
                            If channelNo = 1 Then
                                ' JSON object
                                Try
                                    ' Each channel-1 chunk is parsed on its own and replaces
                                    ' message, so a channel-1 reply has to arrive complete in one
                                    ' call.
                                    tmpResponse.message = JsonConvert.DeserializeObject(Of ResponseMessage)(receivedMessage, DisplayDefaults.JsonSettings)
                                Catch ex As JsonException
                                    tmpResponse.errorOccurred = True
                                    AppLogger.Log(AppLogger.LogLevel.ERROR, ResourceStrings.GetString(853002497) & receivedMessage, 0, 0, 0)
                                    ' The entry is flagged and the sender woken before the throw
                                    ' leaves this handler.
                                    tmpResponse.responseReceivedEvent.Set()
                                    Throw New ServerCommunicationException(ResourceStrings.GetString(853002533))
                                End Try
                            Else
                                ' Plain text messages 
                                If receivedMessage.Length > 20 Then
                                    ' Only chunks longer than 20 characters are checked for the
                                    ' error prefix, so a shorter chunk is appended even when it
                                    ' starts with that prefix.
                                    If receivedMessage.Substring(0, Len(ResourceStrings.GetString(853002336))) = ResourceStrings.GetString(853002336) Then
                                        tmpResponse.errorOccurred = True
                                        tmpResponse.errorMessage = receivedMessage
                                    Else
                                        If tmpResponse.message Is Nothing Then
                                            tmpResponse.message = receivedMessage
                                        Else
                                            ' Chunks are joined in arrival order to rebuild a
                                            ' reply that was split across calls.
                                            tmpResponse.message &= receivedMessage
                                        End If
                                    End If
                                Else
                                    If tmpResponse.message Is Nothing Then
                                        tmpResponse.message = receivedMessage
                                    Else
                                        tmpResponse.message &= receivedMessage
                                    End If
                                End If
                            End If
                            ' Set wakes the sender waiting in send, while Reset keeps it blocked
                            ' because more chunks of the same reply are due.
                            If responseReceivedEventLast Then
                                tmpResponse.responseReceivedEvent.Set()
                            Else
                                tmpResponse.responseReceivedEvent.Reset()
                            End If
                        Case Else
                            ' With several pending entries, a chunk meant for one of them is
                            ' logged as unexpected against each of the others.
                            AppLogger.Log(AppLogger.LogLevel.WARNING, ResourceStrings.GetString(853002259) & channelNo & ResourceStrings.GetString(853002301) & receivedMessage, 0, 0, 0)

                    End Select
                End If
                ' The control checks run once per pending entry, so a confirmation or an error
                ' marks every pending request, not just one.
                If channelNo = 255 Then
                    ' Notify the sender that the request was successfully transmitted
                    Dim confirmOrError As String = String.Empty
                    If receivedMessage = ResourceStrings.GetString(853002287) Then
                        tmpResponse.requestSentOK = True
                    End If
                    If receivedMessage = ResourceStrings.GetString(853004249) Then
                        ' This message stops the TCP client, and the next send then finds it not
                        ' running and reopens it.
                        If theTcpClient IsNot Nothing Then theTcpClient.StopRunning()
                    End If
                    If receivedMessage.Length > 4 Then
                        confirmOrError = receivedMessage.Substring(0, 5)
                    End If
                    ' The first five characters are compared with an error marker; the text after
                    ' the first separator becomes errorMessage and the sender is woken at once.
                    If confirmOrError = ResourceStrings.GetString(853004237) Then
                        Dim errorSubStrings() As String = Split(receivedMessage, ResourceStrings.GetString(853004281))
                        tmpResponse.errorOccurred = True
                        tmpResponse.errorMessage = errorSubStrings(1)
                        tmpResponse.responseReceivedEvent.Set()
                    End If
                End If
                responseIndex += 1
            End While
        Catch Ex As Exception
            Throw
        End Try
    End Sub

    Friend NotInheritable Class ConnectionOptions
        Private _optionA As Integer
        Private _optionB As Integer
        Private _optionC As Integer

        Public Sub New()
        End Sub
    End Class

End Module
