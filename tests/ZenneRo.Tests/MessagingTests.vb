Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports AdvantageCommonCode

''' <summary>
''' 001's client talking to 004's ServerMessaging over loopback, from behind the licence gate: the
''' settings store as TestSettings sets it up (with the plain key "fzp" that ProcessRequest reads),
''' a licence with no module licensed, and company 0's gateway store opened behind its hidden
''' connection string with the schema version its upgrade check leaves.
''' </summary>
Public Class MessagingTests
    Implements IDisposable

    Private Const Any As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static
    Private ReadOnly port As Integer
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "zr-msg-" & Guid.NewGuid().ToString("N"))
    Private client As TcpCommClient = Nothing

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        JsonSettings.setEventLog(New EventLog("Application", ".", "ZenneRo.Tests"))
        TestSettings.NewSettings(folder, New Dictionary(Of String, String) From {{"fzp", "False"}})
        Globals.Gateway = TestSettings.OpenStore(Of SchemaUpgradeScript)(IO.Path.Combine(folder, "gateway.db"))
        Globals.Gateway.SchemaVersion = "91"
        Globals.CurrentCompany = New Company()
        Globals.CurrentCompany.SetId(0)
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        ServerMessaging.StartListening(port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If client IsNot Nothing Then client.StopRunning()
        ServerMessaging.StopListening()
        Globals.Gateway.CloseConnection(0)
        Globals.Gateway = Nothing
        Globals.CurrentCompany = Nothing
        IO.Directory.Delete(folder, True)
    End Sub

    Private Sub Connect(callback As TcpCommClient.ClientCallbackDelegate)
        client = New TcpCommClient(callback, Nothing)
        Dim socket As New TcpClient()
        socket.Connect(IPAddress.Loopback, port)
        client.Connect(IPAddress.Loopback, port, socket)
    End Sub

    ''' <summary>
    ''' The client's JSON date format is hidden (852984385), and the server cannot read a date
    ''' written with it; the client is given the server's own format. Returns the one it had.
    ''' </summary>
    Private Shared Function ClientDateFormat(format As String) As String
        Dim options = DirectCast(GetType(TcpCommClient).Assembly.GetType("AdvantageCommonCode.DisplayDefaults").GetField("JsonSettings", Any).GetValue(Nothing), Newtonsoft.Json.JsonSerializerSettings)
        ClientDateFormat = options.DateFormatString
        options.DateFormatString = format
    End Function

    ''' <summary>
    ''' A type-1 licence handshake sent as Handshake sends it reaches ProcessRequest and its
    ''' ResponseMessage comes back to ServerCommunication on channel 1. The host and port are read
    ''' from settings under hidden keys and the library that creates the client takes a hidden
    ''' password, so the client is made and connected to the port directly, as
    ''' connectToSpecificIPOnPort leaves it. Handshake itself stops at its log file's hidden
    ''' setting and sends a hidden command (853001222), so the request is sent as Handshake sends
    ''' it, with the server's plain command for the licence handshake.
    ''' </summary>
    <Fact>
    Public Sub HandshakeRequestIsAnsweredByProcessRequest()
        Dim comms As Type = GetType(TcpCommClient).Assembly.GetType("AdvantageCommonCode.ServerCommunication")
        Connect(DirectCast([Delegate].CreateDelegate(GetType(TcpCommClient.ClientCallbackDelegate), comms.GetMethod("HandleIncomingData", Any)), TcpCommClient.ClientCallbackDelegate))
        comms.GetField("theTcpClient", Any).SetValue(Nothing, client)
        comms.GetField("serverResponses", Any).SetValue(Nothing, New List(Of ServerCommunication.ServerResponse))
        Dim hiddenFormat As String = ClientDateFormat(JsonSettings.DefaultOptions.DateFormatString)
        Try
            Dim request As New ServerCommunication.ServerRequestMessage With {.command = ".9"}
            Dim response As ServerCommunication.ServerResponse = New ServerCommunication.ServerMessage(Of ServerCommunication.ResponseMessage)(request, 1, True, 1).send()
            Dim answer As ServerCommunication.ResponseMessage = CType(response.message, ServerCommunication.ResponseMessage)
            Assert.True(answer.operationSucceeded)
            Assert.Equal(91, answer.version)
            Assert.Equal(0, answer.companyNumber)
            Assert.True(answer.callerVersionAllowed)
        Finally
            ClientDateFormat(hiddenFormat)
        End Try
    End Sub

    ''' <summary>
    ''' Types 0 and 252 get no reply; a type-1 request ProcessRequest cannot read is answered on
    ''' channel 255 with its "error Type : message" text. One connection answers in order, so the
    ''' first reply is the third request's.
    ''' </summary>
    <Fact>
    Public Sub TypesOutsideTheRangeAreIgnoredAndFailuresAnsweredOn255()
        Dim replies As New List(Of String)
        Dim replied As New ManualResetEvent(False)
        Connect(Sub(bytes, channel, last)
                    SyncLock replies
                        replies.Add(channel & "|" & Encoding.UTF8.GetString(bytes))
                        replied.Set()
                    End SyncLock
                End Sub)
        client.SendBytes(Encoding.UTF8.GetBytes("{}"), 0)
        client.SendBytes(Encoding.UTF8.GetBytes("{}"), 252)
        client.SendBytes(Encoding.UTF8.GetBytes("null"), 1)
        Assert.True(replied.WaitOne(5000))
        Assert.StartsWith("255|error NullReferenceException : ", replies(0))
    End Sub

    ''' <summary>
    ''' A support ticket that fails while it is built (no current company) leaves the way clear: a
    ''' ticket of another type raised after it is built too, and fails the same way.
    ''' </summary>
    <Fact>
    Public Sub AFailedSupportTicketDoesNotSuppressTheNextOne()
        JsonSettings.CurrentLicence = New Licencing.Licence()
        Globals.CurrentCompany = Nothing
        Try
            Assert.Throws(Of NullReferenceException)(Sub() Notifications.RaiseSupportTicket("first " & Guid.NewGuid().ToString(), 0, 0, ""))
            Assert.Throws(Of NullReferenceException)(Sub() Notifications.RaiseSupportTicket("second " & Guid.NewGuid().ToString(), 0, 0, ""))
        Finally
            JsonSettings.CurrentLicence = Nothing
        End Try
    End Sub

End Class
