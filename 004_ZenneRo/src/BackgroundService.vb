' Runs a Windows service host whose startup initializes the company loader, plus a message
' pipeline that hands a port to a RepeatingTimer whose callback, HandleRequest, decodes each
' completed message as UTF-8 JSON and routes it by message type. ProcessRequest handles type 1
' inline and passes other types to SendToProcessJSON, which deserializes the matching request
' class and serializes the handler's reply. Every path returns a ProcessResult whose status byte
' and text go back through the same listener. Alongside are file-name helpers and database
' helpers. The database helpers cache column ordinals by name in module state that lasts until
' ClearOrdinalCache is called.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports AdvantageCommonCode
Imports AdvantageCommonCode.Licencing
Imports AdvantageCommonCode.TransportClasses
Imports ZenneRo.ServerJsonManipulation
Imports ZenneRo.CustomerFunctions

''' <summary>
''' Static helpers for building file paths and writing files; every member is Shared and the class
''' cannot be inherited.
''' </summary>
Friend NotInheritable Class FileHelpers
    ''' <summary>
    ''' Splits on every dot and drops the last piece, so "a.b.txt" gives "a.b". A name with no dot
    ''' shrinks to an empty array and gives an empty string. Any exception is swallowed and also
    ''' yields an empty string.
    ''' </summary>
    Friend Shared Function ParentPath(sFileName As String) As String
        Dim sRtnString As String = String.Empty
        Try
            Dim aFileParts() As String
            aFileParts = Split(sFileName, ".")
            ReDim Preserve aFileParts(UBound(aFileParts) - 1)
            sRtnString = String.Join(".", aFileParts)
        Catch
        End Try
        Return sRtnString
    End Function

    ''' <summary>
    ''' Returns the text after the last dot with a leading dot, so "a.b.txt" gives ".txt". A name
    ''' with no dot gives the whole name with a dot in front, e.g. "abc" gives ".abc". Errors give
    ''' an empty string.
    ''' </summary>
    Friend Shared Function LastSegment(sFileName As String) As String
        Dim sRtnString As String = String.Empty
        Try
            Dim aFileParts() As String
            aFileParts = Split(sFileName, ".")
            sRtnString = "." & aFileParts(UBound(aFileParts))
        Catch
        End Try
        Return sRtnString
    End Function

    ''' <summary>
    ''' Removes, rather than replaces, every character the platform reports as invalid in a file
    ''' name, so on Windows "a/b:c" becomes "abc".
    ''' </summary>
    Friend Shared Function SanitizeFileName(ByVal fileName As String) As String
        Dim invalidChars As Char() = Path.GetInvalidFileNameChars()
        Dim replace As String = fileName
        For Each c As Char In invalidChars
            replace = replace.Replace(CStr(c), String.Empty)
        Next c
        Return replace
    End Function

    ''' <summary>
    ''' Builds folder\name+extension from the sanitized name and creates the folder if needed. If
    ''' that file exists, it raises cnt and tries name(cnt) until a free name is found. With cnt = 0
    ''' and both rep.pdf and rep(1).pdf present, the result is rep(2).pdf. The extension must carry
    ''' its own leading dot.
    ''' </summary>
    Friend Shared Function UniqueFilePath(ByVal folderPath As String, ByVal fileName As String, ByVal extension As String, ByVal cnt As Integer) As String
        Dim cleanName As String = SanitizeFileName(fileName)
        Dim newFileName As String = folderPath & "\" & cleanName & extension
        SystemHelpers.EnsureDirectory(folderPath)
        While File.Exists(newFileName)
            cnt += 1
            newFileName = folderPath & "\" & cleanName & "(" & cnt & ")" & extension
        End While
        Return newFileName
    End Function

    ''' <summary>
    ''' File.Create truncates any existing file, so a Nothing array still leaves an empty file at
    ''' that path.
    ''' </summary>
    Friend Shared Sub WriteBytesToFile(ByRef b As Byte(), ByVal fileName As String)
        Using fs As FileStream = File.Create(fileName)
            If b IsNot Nothing Then
                fs.Write(b, 0, b.Length)
            End If
        End Using
    End Sub
End Class

''' <summary>
''' Helpers for reading nullable values from ADO.NET readers and rows and for preparing command
''' parameters.
''' </summary>
Module DatabaseHelpers
    ''' <summary>
    ''' Maps a column name to an ordinal and is shared by all callers and readers. It is keyed only
    ''' by name, so it must be cleared before reading a result set whose columns are in a different
    ''' order.
    ''' </summary>
    Private ordinalCache As Dictionary(Of String, Integer) = Nothing

    ''' <summary>
    ''' Dropping the dictionary makes the next GetDBColIndex call start an empty cache and look each
    ''' ordinal up again.
    ''' </summary>
    Friend Sub ClearOrdinalCache()
        ordinalCache = Nothing
    End Sub

    ''' <summary>
    ''' The caller owns the returned reader and must close it. SqlCommand.ExecuteReader requires the
    ''' connection to be open already.
    ''' </summary>
    Friend Function ExecuteReader(ByVal connection As SqlClient.SqlConnection, ByVal sql As String) As SqlClient.SqlDataReader
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql, connection)
        ExecuteReader = cmd.ExecuteReader
    End Function

    ''' <summary>
    ''' Resolves the column ordinal through the reader passed as dbCommand, using the cache, and
    ''' reads the value from dataReader at that ordinal. DBNull becomes Nothing, and any failure,
    ''' such as an unknown column name, also returns Nothing instead of throwing.
    ''' </summary>
    Friend Function GetRecordValue(ByRef dbCommand As SqlClient.SqlDataReader, ByVal dataReader As IDataRecord, ByVal value As String, ByVal dataType As Type) As Object
        GetRecordValue = Nothing
        Try
            GetRecordValue = dataReader.Item(GetDBColIndex(dbCommand, value))
            If TypeOf GetRecordValue Is DBNull Then
                GetRecordValue = Nothing
            End If
        Catch
        End Try

    End Function

    ''' <summary>
    ''' Reads a DataRow column by name. DBNull and a missing column both return Nothing, because the
    ''' exception is swallowed.
    ''' </summary>
    Friend Function GetRowValue(ByRef dataRow As DataRow, ByVal value As String) As Object
        GetRowValue = Nothing
        Try
            If Not IsDBNull(dataRow(value)) Then
                GetRowValue = dataRow(value)
            End If
        Catch

        End Try

    End Function

    ''' <summary>
    ''' Creates the cache on first use and calls GetOrdinal only the first time a name is seen. If
    ''' "Name" was cached as 2, a later reader with Name at 0 still gets 2 unless the cache was
    ''' cleared. A failing GetOrdinal adds nothing, so the lookup is retried next time.
    ''' </summary>
    Private Function GetDBColIndex(dbCommand As SqlClient.SqlDataReader, value As String) As Integer
        If ordinalCache Is Nothing Then
            ordinalCache = New Dictionary(Of String, Integer)
        End If

        If Not ordinalCache.ContainsKey(value) Then
            ordinalCache.Add(value, dbCommand.GetOrdinal(value))
        End If
        Return ordinalCache.Item(value)
    End Function

    ''' <summary>
    ''' ADO.NET treats a parameter whose Value is Nothing as not supplied, so each such value is
    ''' replaced with DBNull.Value so it is sent as SQL NULL. The ByRef command is changed in place.
    ''' </summary>
    Friend Sub ReplaceNullParameters(ByRef cmd As SqlClient.SqlCommand)
        For Each param As SqlClient.SqlParameter In cmd.Parameters
            If param.Value Is Nothing Then
                param.Value = DBNull.Value
            End If
        Next
    End Sub
End Module

''' <summary>
''' Windows service entry point: it writes lifecycle events to its own event log and delegates real
''' start and stop work to CompanyServiceLoader.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public NotInheritable Class HubService
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer
    Friend WithEvents EventLog1 As System.Diagnostics.EventLog

    ''' <summary>
    ''' InitializeComponent must run first so EventLog1 exists before its Source and Log are set.
    ''' The event source is registered under the service name only if it does not already exist. The
    ''' same log is then handed to JsonSettings.
    ''' </summary>
    Public Sub New()
        'This call is required by the Component Designer.
        InitializeComponent()

        ' Create the source, if it does not already exist.
        If Not System.Diagnostics.EventLog.SourceExists(ServiceConnection.ServiceName) Then
            System.Diagnostics.EventLog.CreateEventSource(ServiceConnection.ServiceName, ServiceConnection.EventLogName)
        End If
        EventLog1.Source = ServiceConnection.ServiceName
        EventLog1.Log = ServiceConnection.EventLogName

        ' Set the levels of trace
        JsonSettings.setEventLog(Me.EventLog1)
        JsonSettings.ListeningLevel = False
    End Sub

    ''' <summary>
    ''' The unhandled-exception handler is attached before initialization, so failures on background
    ''' threads started during Initialize are still logged. A failure while starting is logged with
    ''' its type, message, stack and one level of inner exception, and then the service stops
    ''' itself.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "service " & ServiceConnection.ServiceName & " On start ", 40002, 40, 0)

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

        Try

            CompanyServiceLoader.Initialize()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "service " & ServiceConnection.ServiceName & " started ", 40003, 40, 0)

        Catch ex As Exception
            Dim sEnd As String = (ex.GetType.ToString & " : " & ex.Message & ex.StackTrace)
            If ex.InnerException IsNot Nothing Then
                sEnd = sEnd & Environment.NewLine & ex.InnerException.GetType.ToString & " : " & ex.InnerException.Message & ex.InnerException.StackTrace
            End If
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Service failed to start : " & sEnd, 40004, 40, 0)
            ' Calling Stop from inside OnStart ends the service instead of leaving it running with
            ' nothing initialized.
            Me.Stop()
        End Try

    End Sub


    ''' <summary>
    ''' Shutdown errors are logged and not rethrown, so the service still completes its stop.
    ''' </summary>
    Protected Overrides Sub OnStop()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, " service " & ServiceConnection.ServiceName & " On stop ", 40005, 40, 0)
        Try

            CompanyServiceLoader.Shutdown()

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "service " & ServiceConnection.ServiceName & " stopped ", 40006, 40, 0)

        Catch ex As Exception
            ' Only the first inner exception is appended; deeper inner exceptions are not walked.
            Dim sb As New Text.StringBuilder
            sb.Append("Service failed to stop : " & ex.GetType.ToString & " : " & ex.Message & ex.StackTrace)
            If ex.InnerException IsNot Nothing Then
                sb.Append(Environment.NewLine & ex.InnerException.GetType.ToString & " : " & ex.InnerException.Message & ex.InnerException.StackTrace)
            End If

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, sb.ToString, 40008, 0, 0)

        End Try


    End Sub

    ''' <summary>
    ''' Only logs the exception object. Handling this event does not stop the runtime from ending
    ''' the process.
    ''' </summary>
    Public Sub OnUnhandledException(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Unhandled exception : " & args.ExceptionObject.ToString, 40007, 40, 0)
    End Sub

    ''' <summary>
    ''' Disposes the designer container only on explicit disposal, and always calls the base class
    ''' in Finally.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' ServiceBase.Run blocks until the service stops, and the service runs in a multithreaded
    ''' apartment.
    ''' </summary>
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Public Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New HubService})
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog()
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'EventLog1
        '
        Me.EventLog1.Log = ServiceConnection.EventLogName
        '
        'HubService
        '
        Me.ServiceName = ServiceConnection.ServiceName
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

End Class

''' <summary>
''' Owns the single listener for the process and turns completed messages into JSON responses.
''' </summary>
Module ServerMessaging
    ''' <summary>
    ''' Set by StartListening before StartListener reads it, so the two must be called in that
    ''' order.
    ''' </summary>
    Private listenPort As Integer = 0
    ''' <summary>
    ''' Stays Nothing until StartListener runs. HandleRequest sends replies through it, so it must
    ''' be assigned before any message arrives.
    ''' </summary>
    Private listener As RepeatingTimer = Nothing

    Friend Sub StartListening(nPort As Integer)
        listenPort = nPort
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "port " & listenPort, 1101, 0, 0)
        StartListener()
    End Sub

    ''' <summary>
    ''' Does nothing if the listener was never started. The reference is kept afterwards.
    ''' </summary>
    Friend Sub StopListening()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "stop listener", 1102, 0, 0)
        If listener IsNot Nothing Then
            listener.StopListener()
        End If
    End Sub

    ''' <summary>
    ''' Takes one snapshot of active TCP listeners and returns the first port not in it, scanning
    ''' nStartPort to 8271 and then 49153 to 65535. From 8270 with 8270 taken, it returns 8271. A
    ''' start above 8271 skips the first range. If every port is taken, it throws FatalException.
    ''' </summary>
    Private Function GetDefaultPortNumber(nStartPort As Integer) As Integer

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "get default port", 1103, 0, 0)
        ' get a list of all network TCP listeners currently  
        ' active on this machine 
        Dim netTCPListeners As IPEndPoint() =
        System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "netTCPListeners", 1104, 0, 0)

        ' find a port for the server to use to connect to at this IP address
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "find a valid port starting from " & nStartPort & " to 8271", 1105, 0, 0)

        For i = nStartPort To 8271
            If ValidPort(netTCPListeners, i) Then
                GetDefaultPortNumber = i
                Exit Function
            End If
        Next
        ' if we drop to here we didn't find a valid port in the first range
        ' so try using above 49152 to avoid the range commonly used for server ports
        ' system assigns above that
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "find a valid port starting above 49152", 1106, 0, 0)
        For i = 49153 To 65535
            If ValidPort(netTCPListeners, i) Then
                GetDefaultPortNumber = i
                Exit Function
            End If
        Next
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "No valid port number", 1107, 0, 0)
        Throw New FatalException("No valid port number")

    End Function

    ''' <summary>
    ''' A port counts as taken if any listening endpoint uses that number, whatever its local
    ''' address. Each check is logged at verbose level.
    ''' </summary>
    Private Function ValidPort(netTCPListeners As IPEndPoint(), nPort As Integer) As Boolean
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "check a valid port " & nPort & " for use", 1108, 0, 0)
        ValidPort = True
        For Each netTCPListener As IPEndPoint In netTCPListeners
            If netTCPListener.Port = nPort Then
                ValidPort = False
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Port " & nPort & " is in use", 1109, 0, 0)
                Exit Function
            End If
        Next
    End Function

    ''' <summary>
    ''' Replaces any earlier listener reference with a new RepeatingTimer that calls HandleRequest,
    ''' and then starts it on listenPort.
    ''' </summary>
    Private Sub StartListener()

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "start listener on port " & listenPort, 1110, 0, 0)

        listener = New RepeatingTimer(AddressOf HandleRequest, 9000000UI)
        listener.StartListener(listenPort)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "listener started", 1111, 0, 0)

    End Sub

    ''' <summary>
    ''' Decodes the buffer as UTF-8 and processes only message numbers 1 to 251; any other number is
    ''' ignored and gets no reply. The arguments are passed by position, so nLen becomes
    ''' ProcessRequest's nPort and port becomes its iRequest. A reply is sent only when the result
    ''' is marked ReadyToSend.
    ''' </summary>
    Friend Sub HandleRequest(data As Byte(), nLen As Integer, port As Integer, nCurrent As Integer, bFinished As Boolean)

        Dim msg As String = SystemHelpers.DecodeUtf8(data)
        If nCurrent > 0 And nCurrent < 252 Then
            'called when all packets are received and a message is ready to process
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "msg " & port & " " & nCurrent & " " & nLen & " : " & msg, 1112, 0, nLen)
            Dim response As ProcessResult = ProcessRequest(nCurrent, msg, nLen, port)
            If response.ReadyToSend Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "resp " & port & " " & response._statusCode & " " & nLen, 1113, 0, nLen)
                ' The status code becomes a byte, so it must stay within 0 to 255. The codes set
                ' here are the message type (1 to 251) or 255 for errors.
                listener.SendResponse(SystemHelpers.EncodeUtf8(response.ToSend), CByte(response._statusCode), nLen)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Holds a result flag, text and code. The code is -1 until a caller sets it.
    ''' </summary>
    Friend NotInheritable Class Outcome
        Friend _succeeded As Boolean = False
        Friend _message As String = String.Empty
        Friend _code As Integer = -1

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Result of CommonCodeVersionCheck. The constructor starts with disallowed, 0 and 0, and the
    ''' check then sets allowed to True before comparing.
    ''' </summary>
    Friend NotInheritable Class VersionCheck
        Private _commonCodeVersionAllowed As Boolean
        Private _majorVersion As Integer
        Private _minorVersion As Integer

        Public Sub New()
            CommonCodeVersionAllowed = False
            MajorVersion = 0
            MinorVersion = 0
        End Sub

        Public Property CommonCodeVersionAllowed As Boolean
            Get
                Return _commonCodeVersionAllowed
            End Get
            Set(ByVal value As Boolean)
                _commonCodeVersionAllowed = value
            End Set
        End Property
        Public Property MajorVersion As Integer
            Get
                Return _majorVersion
            End Get
            Set(ByVal value As Integer)
                _majorVersion = value
            End Set
        End Property
        Public Property MinorVersion As Integer
            Get
                Return _minorVersion
            End Get
            Set(ByVal value As Integer)
                _minorVersion = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Reply built for one request. ReadyToSend starts False, and HandleRequest sends ToSend only
    ''' once it is True.
    ''' </summary>
    Friend NotInheritable Class ProcessResult
        Friend Sub New()
            ReadyToSend = False
        End Sub

        Private _readyToSend As Boolean
        Public Property ReadyToSend As Boolean
            Get
                Return _readyToSend
            End Get
            Set(ByVal value As Boolean)
                _readyToSend = value
            End Set
        End Property

        Private _toSend As String
        Public Property ToSend As String
            Get
                Return _toSend
            End Get
            Set(ByVal value As String)
                _toSend = value
            End Set
        End Property

        ''' <summary>
        ''' Sent back as the response's status byte.
        ''' </summary>
        Friend _statusCode As Integer
    End Class

    ''' <summary>
    ''' Sets the thread context from iRequest first, and optionally logs the raw request. It then
    ''' handles type 1 inline and sends every other type to SendToProcessJSON. Any exception
    ''' escaping either path becomes status 255 with the exception type and message as the reply
    ''' text.
    ''' </summary>
    Friend Function ProcessRequest(messageType As Integer, msgJson As String, nPort As Integer, iRequest As Integer) As ProcessResult

        StartupCoordinator.SetThreadContext(iRequest)
        Dim s As ProcessResult = Nothing

        ' The raw message is written to the gateway log only when the "fzp" setting is True.
        If Settings.getBooleanValue("fzp") Then
            Globals.Gateway.InsertLogEntry(messageType, msgJson, nPort)
        End If

        Try

            If messageType = 1 Then

                ' Status 1 and ReadyToSend are set before parsing. A command other than ".9" or
                ' ".10" therefore leaves ToSend unset but still marked ready.
                s = New ProcessResult
                s.ReadyToSend = True
                s._statusCode = 1

                Dim requestMessage = JsonConvert.DeserializeObject(Of ServerRequestMessage)(msgJson, JsonSettings.DefaultOptions)

                Select Case requestMessage.command
                    Case = ".9"
                        Dim responseMessageLic As New ResponseMessage
                        responseMessageLic.version = CInt(Globals.Gateway.SchemaVersion)
                        responseMessageLic.operationSucceeded = True
                        ' Version fields are filled only for request version 3 or higher; older
                        ' callers receive the default values.
                        If requestMessage.version >= 3 Then
                            Dim versionCheckResult = CommonCodeVersionCheck(requestMessage.callerApplicationVersion)
                            responseMessageLic.callerVersionAllowed = versionCheckResult.CommonCodeVersionAllowed
                            responseMessageLic.serverVersionMajor = versionCheckResult.MajorVersion
                            responseMessageLic.serverVersionMinor = versionCheckResult.MinorVersion
                        End If
                        responseMessageLic.companyNumber = Globals.CurrentCompany.GetId()

                        ' A licence failure is reported in the response body, and the reply still
                        ' goes out with status 1.
                        Try
                            LicenceValidation(requestMessage.licence, nPort)
                        Catch ex As LicenceException
                            responseMessageLic.operationSucceeded = False
                            responseMessageLic.message = ex.Message
                        End Try

                        ' The driver list refresh runs only when a current user exists whose email
                        ' is neither "notfound" nor empty. Its errors are swallowed so they cannot
                        ' change the licence reply.
                        Try
                            If JsonSettings.CurrentUser IsNot Nothing AndAlso (JsonSettings.CurrentUser.emailAddress <> "notfound" And JsonSettings.CurrentUser.emailAddress <> String.Empty) Then
                                TryDownloadListOfDrivers(nPort)
                            End If
                        Catch ex As Exception

                        End Try

                        s.ToSend = JsonConvert.SerializeObject(responseMessageLic, JsonSettings.DefaultOptions)

                    Case = ".10"

                        Dim responseMessageEmail As New ResponseMessage

                        ' The email is sent with the fixed body "body", and the request's address
                        ' serves both as the single address and as the only list entry.
                        Dim sBody As String = "body"
                        Dim sEmail As String = requestMessage.emailAddress
                        Dim sEmails = New List(Of String) From {requestMessage.emailAddress}
                        responseMessageEmail.operationSucceeded = Email.SendEmail(sBody, sEmail, sEmails, nPort)

                        s.ToSend = JsonConvert.SerializeObject(responseMessageEmail, JsonSettings.DefaultOptions)

                End Select

            Else
                s = SendToProcessJSON(messageType, msgJson, nPort, iRequest)
            End If

        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "error " & ex.GetType.Name & " : " & ex.Message & ex.StackTrace, 1115, 0, nPort)
            ' Reuses the result if the type 1 branch had already created it, overwriting its text
            ' and status.
            If s Is Nothing Then
                s = New ProcessResult
            End If
            s.ReadyToSend = True
            s._statusCode = 255
            s.ToSend = "error " & ex.GetType.Name & " : " & ex.Message
        End Try
        Return s
    End Function

    ''' <summary>
    ''' Check a sent version against the current version of the server
    ''' </summary>
    ''' <param name="sentVersion">sent version in string format 1.0.20.2</param>
    Private Function CommonCodeVersionCheck(sentVersion As String) As VersionCheck

        Dim rtnValue As New VersionCheck

        rtnValue.CommonCodeVersionAllowed = True

        If sentVersion <> String.Empty Then
            Dim CurrentVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            Dim semver() = sentVersion.Split("."c)
            If UBound(semver) = 2 Then
                If CInt(semver(0)) <> CurrentVersion.Major Then
                    rtnValue.CommonCodeVersionAllowed = False
                    rtnValue.MajorVersion = CurrentVersion.Major
                    rtnValue.MinorVersion = CurrentVersion.Minor
                End If
            End If
        End If
        Return rtnValue
    End Function

    ''' <summary>
    ''' The status code equals the message type. Types 2 to 6 are handled. Any other type gives a
    ''' ready result with no text. Types 2 and 4 have no local Try, so their errors surface as
    ''' status 255 from ProcessRequest. Types 3, 5 and 6 reply with a failure object under their own
    ''' status code.
    ''' </summary>
    Private Function SendToProcessJSON(iMessageType As Integer, msgJson As String, nPort As Integer, iRequest As Integer) As ProcessResult


        Dim resp As New ProcessResult With {
            .ReadyToSend = True,
            ._statusCode = iMessageType
        }

        Select Case iMessageType

            Case 2

                Dim request As JsonManipulation.LicenceRequestMessage =
                  JsonConvert.DeserializeObject(Of JsonManipulation.LicenceRequestMessage)(msgJson, JsonSettings.DefaultOptions)

                Dim response As Licencing.LicenceResponseMessage =
                        WebappMessageProcessing.HandleLicenceRequest(request, nPort)

                ' return the structured licence data
                resp.ToSend = JsonConvert.SerializeObject(response, JsonSettings.DefaultOptions)

            Case 3

                Try
                    Dim response As PurchaseOrderFunctions.PurchaseOrderMessage = PurchaseOrderProcessing.ProcessPurchaseOrderMessage(
                      JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PurchaseOrderMessage)(msgJson, JsonSettings.DefaultOptions), nPort)

                    ' Purchase order replies are indented, and the full JSON is logged only when
                    ' the response asks for it.
                    resp.ToSend = JsonConvert.SerializeObject(response, Formatting.Indented, JsonSettings.DefaultOptions)
                    If response.logJsonString Then
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "po message : " & resp.ToSend, 1114, 0, nPort)
                    End If
                Catch x As JsonSerializationException
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "po message : " & x.GetType.Name & " : " & x.Message & " : " & msgJson, 1132, 0, nPort)

                    Dim response As New PurchaseOrderFunctions.PurchaseOrderMessage
                    response.operationSucceeded = False
                    response.message = "invalid message"
                    resp.ToSend = JsonConvert.SerializeObject(response, Formatting.Indented, JsonSettings.DefaultOptions)
                Catch jsonReader As JsonReaderException
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "po message : " & jsonReader.GetType.Name & " : " & jsonReader.Message & " : " & msgJson, 1134, 0, nPort)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, jsonReader.ToString, 1135, 0, nPort)
                    Dim response As New PurchaseOrderFunctions.PurchaseOrderMessage
                    response.operationSucceeded = False
                    response.message = "invalid message"
                    resp.ToSend = JsonConvert.SerializeObject(response, Formatting.Indented, JsonSettings.DefaultOptions)
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "error " & ex.GetType.Name & " : " & ex.Message & ex.StackTrace, 1131, 0, nPort)
                    Dim response As New PurchaseOrderFunctions.PurchaseOrderMessage
                    response.operationSucceeded = False
                    response.message = "general error"
                    resp.ToSend = JsonConvert.SerializeObject(response, Formatting.Indented, JsonSettings.DefaultOptions)
                End Try


            Case 4

                Dim response As ResponseMessage = BackgroundServiceManagement.ProcessServiceRequest(
                  JsonConvert.DeserializeObject(Of ServerRequestMessage)(msgJson, JsonSettings.DefaultOptions), nPort)

                resp.ToSend = JsonConvert.SerializeObject(response, JsonSettings.DefaultOptions)

            Case 5

                ' Deserialization happens outside the Try, so malformed JSON here ends as status
                ' 255, not as a CustomerMessage failure.
                Dim requestMessage As CustomerRequestMessage = JsonConvert.DeserializeObject(Of CustomerRequestMessage)(msgJson, JsonSettings.DefaultOptions)
                Try
                    Dim response As CustomerMessage = CustomerCommandProcessor.ProcessCustomerRequest(requestMessage, nPort)
                    resp.ToSend = JsonConvert.SerializeObject(response, JsonSettings.DefaultOptions)
                Catch ex As InvalidRecordException
                    ' A record clash is logged as a warning and answered with a fixed message, not
                    ' the exception text.
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Remote exception : " & ex.ToString & " : ******", 1123, 0, nPort)
                    Dim response As New CustomerMessage
                    response.operationSucceeded = False
                    response.errorMessage = "Customer already in use on another company."
                    resp.ToSend = JsonConvert.SerializeObject(response, Formatting.Indented, JsonSettings.DefaultOptions)
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "error " & ex.GetType.Name & " : " & ex.Message & ex.StackTrace, 1118, 0, nPort)
                    Dim response As New CustomerMessage
                    response.operationSucceeded = False
                    response.errorMessage = ex.Message
                    resp.ToSend = JsonConvert.SerializeObject(response, Formatting.Indented, JsonSettings.DefaultOptions)
                End Try

            Case 6
                ' The message is parsed twice: once as a base message to read its inner type, then
                ' again as the specific request class. A missing or zero inner type is treated as
                ' 1, the customer request.
                Dim baseMessage = JsonConvert.DeserializeObject(Of BasicRequestMessage)(msgJson, JsonSettings.DefaultOptions)
                Dim messageType = baseMessage.messageType
                If messageType = 0 Then
                    messageType = 1
                End If
                Try
                    ' Inner types 1 to 7 each pick a handler. Any other value leaves ToSend unset.
                    Select Case messageType
                        Case 1
                            Dim response As CustomerMessage = CustomerCommandProcessor.ProcessCustomerRequest(JsonConvert.DeserializeObject(Of CustomerRequestMessage)(msgJson, JsonSettings.DefaultOptions), nPort)
                            resp.ToSend = JsonConvert.SerializeObject(response, JsonSettings.DefaultOptions)
                        Case 2
                            Dim resp1 = CreditControllerOperations.HandleRequest(JsonConvert.DeserializeObject(Of CreditControllerFunctions.DebtChaserRequestMessage)(msgJson, JsonSettings.DefaultOptions), nPort)
                            resp.ToSend = JsonConvert.SerializeObject(resp1, JsonSettings.DefaultOptions)
                        Case 3
                            Dim resp1 = AutoBackupHelper.BuildMonitorMessage(JsonConvert.DeserializeObject(Of AutoBackupFunctions.AutoBackupMonitorRequestMessage)(msgJson, JsonSettings.DefaultOptions), nPort, iRequest)
                            resp.ToSend = JsonConvert.SerializeObject(resp1, JsonSettings.DefaultOptions)
                        Case 4
                            Dim resp1 = BulkInvoicingCommands.ExecuteRequest(JsonConvert.DeserializeObject(Of BulkInvoicingFunctions.BulkInvoicingRequestMessage)(msgJson, JsonSettings.DefaultOptions), nPort, iRequest)
                            resp.ToSend = JsonConvert.SerializeObject(resp1, JsonSettings.DefaultOptions)
                        Case 5
                            Dim resp1 = DataLoadProcessor.dataLoadRequest(JsonConvert.DeserializeObject(Of DataLoadFunctions.DataLoadRequestMessage)(msgJson, JsonSettings.DefaultOptions), nPort, iRequest)
                            resp.ToSend = JsonConvert.SerializeObject(resp1, JsonSettings.DefaultOptions)
                        Case 6
                            Dim resp1 = GeneralRequestHandler.HandleRequest(JsonConvert.DeserializeObject(Of GeneralRequestMessage)(msgJson, JsonSettings.DefaultOptions), nPort, iRequest)
                            resp.ToSend = JsonConvert.SerializeObject(resp1, JsonSettings.DefaultOptions)
                        Case 7
                            Dim resp1 = DataLoadProcessor.dataLoadDataSave(JsonConvert.DeserializeObject(Of DataLoadFunctions.DataSaveRequestMessage)(msgJson, JsonSettings.DefaultOptions), nPort, iRequest)
                            resp.ToSend = JsonConvert.SerializeObject(resp1, JsonSettings.DefaultOptions)
                    End Select
                Catch ex As InvalidRecordException
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Customer already in use on another company.", 1124, 0, nPort)
                    Dim response As New CustomerMessage
                    response.operationSucceeded = False
                    response.errorMessage = "Customer already in use on another company."
                    resp.ToSend = JsonConvert.SerializeObject(response, Formatting.Indented, JsonSettings.DefaultOptions)
                Catch ex As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "error " & ex.GetType.Name & " : " & ex.Message & ex.StackTrace, 1125, 0, nPort)
                    Dim response As New CustomerMessage
                    response.operationSucceeded = False
                    response.errorMessage = ex.Message
                    resp.ToSend = JsonConvert.SerializeObject(response, Formatting.Indented, JsonSettings.DefaultOptions)
                End Try

        End Select

        Return resp

    End Function

    ''' <summary>
    ''' Nothing JSON does nothing. Otherwise the licence text is decrypted and parsed. Any error
    ''' there is logged and swallowed, so it never reaches the caller's LicenceException handler.
    ''' The licensed user is notified only when a licence was present in the response.
    ''' </summary>
    Private Sub LicenceValidation(licenceJson As String, nPort As Integer)

        Dim licence1 As Licencing.Licence = Nothing
        Dim liUser As Licencing.User = Nothing

        If licenceJson IsNot Nothing Then
            Try
                Dim response As Licencing.LicenceResponseMessage =
                  JsonManipulation.DeserializeLicenceResponse(CipherHelper.DecryptString(licenceJson, True, True))
                licence1 = response.licence
                liUser = response.user
            Catch ex As Exception
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Error @ validation " & ex.ToString, 1126, 0, nPort)
                Exit Sub
            End Try
            If licence1 IsNot Nothing Then
                Notifications.NotifyLicensedUser(liUser, nPort)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the licence and user in JsonSettings shared state, where ProcessRequest reads
    ''' CurrentUser.
    ''' </summary>
    Private Sub SetLicence(licence As Licencing.Licence, user As Licencing.User)
        JsonSettings.CurrentLicence = licence
        JsonSettings.CurrentUser = user
    End Sub

    ''' <summary>
    ''' Refreshing the purchase order caches is the whole of the driver list download.
    ''' </summary>
    Private Sub TryDownloadListOfDrivers(port As Integer)
        PurchaseOrderProcessing.RefreshPurchaseOrderCaches(port)
    End Sub
End Module
