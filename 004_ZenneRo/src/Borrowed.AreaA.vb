' BORROWED, NOT THE PROJECT'S CODE: minimal copies of area A's types (start, settings, stores,
' messaging, scheduling) whose own files are still in NotCompilingYet, holding only the members that
' the compiling files call. Each copy goes when its owner's file compiles.

Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Threading
Imports SQLighter
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports AdvantageCommonCode
Imports ZenneRo.LedgerDocumentFunctions

Friend Module StartupChecks
    Friend Function CheckLicense() As Boolean
        Throw New NotImplementedException()
    End Function

    Friend Function PrefixMessage(ByVal message As String) As String
        Return StringTable.GetString(-54052749) & message
    End Function

    Friend Function IsEnabled() As Boolean
        Return False
    End Function

    Friend Sub Notify(ByVal companyId As Integer, ByVal ticketType As Integer, ByVal message As String)
        Throw New NotImplementedException()
    End Sub
End Module

' Area A's RecordBatch (ZenneRoRequestResponseMessageClasses.vb) holds these lists as
' buyersToCopy/shelvesToCopy/usersToCopy; area B calls them under the names below.
Partial Class RecordBatch
    Private recordsToAdd As New List(Of String)
    Private recordsToUpdate As New List(Of String)
    Private recordsToDelete As New List(Of String)

    Friend Function getRecordsToAdd() As List(Of String)
        Return recordsToAdd
    End Function

    Friend Function getRecordsToUpdate() As List(Of String)
        Return recordsToUpdate
    End Function

    Friend Function getRecordsToDelete() As List(Of String)
        Return recordsToDelete
    End Function
End Class

Partial Friend Module EventLogWriter
    Friend Enum LogLevel As Integer
        TRACE = 0
        Verbose
        DEV
        DEV_DEBUG
        FWE_DEBUG
        Debug
        _DEBUG
        READ
        Detail
        LOG_DETAILED
        Level3
        Level2
        Informational
        Information
        Info
        INF_
        _INFO
        FWE_INFO
        VBS_
        [DEFAULT]
        Always
        Warning
        WRN_
        LOG_WARNING
        _WARNING
        FWE_WARNING
        Abnormal
        [Error]
        ERR
        ERR_
        Errors
        _ERROR
        FWE_ERROR
        ERRORINFO
        ERR_RECOVERABLE
        Exception
        Severe
        Critical
        ALERT
        Fatal
        ErrorWithAlertAndStop
        Silent
        None
    End Enum

    Friend Sub WriteLog(ByVal level As LogLevel, ByVal message As String, ByVal eventId As UInt16, ByVal taskId As Short, ByVal transactionID As Int32)
        Diagnostics.Trace.WriteLine(level.ToString() & " " & eventId & ": " & message)
    End Sub
End Module

Friend Module JsonSettings
    Friend DefaultOptions As New Newtonsoft.Json.JsonSerializerSettings With {.DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Local, .DateFormatString = "yyyy-MM-dd", .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore}
End Module

Partial Friend NotInheritable Class RetryingRunner
    Friend Delegate Sub WorkItem()

    Friend Shared Function ExecuteWithLock(ByVal work As WorkItem, ByVal moduleKind As ModuleNameHelper.ModuleKind, ByVal taskName As String, ByVal successMessage As String, ByVal failureMessage As String, ByVal companyId As Integer, ByVal context As IndexHolder) As ServiceState
        work()
        Return New ServiceState
    End Function
End Class

Public Class CompanyService
    Friend Function RenderPdf(HTML As String, methodStorage As String, title As String, pdfSettings As PdfSettings, ByVal companyId As Integer) As Byte()
        Return ServerPdfHandler.ConvertHtmlToPdf(HTML, methodStorage, title, pdfSettings, companyId)
    End Function
End Class

Friend NotInheritable Class BatchIndex
    Private m_Batches As Dictionary(Of DateTime, Dictionary(Of String, TimesheetSummary))
    Friend Function Batches() As Dictionary(Of DateTime, Dictionary(Of String, TimesheetSummary))
        Return m_Batches
    End Function
    Friend Sub Batches(ByVal value As Dictionary(Of DateTime, Dictionary(Of String, TimesheetSummary)))
        m_Batches = value
    End Sub
    Friend Sub ProcessDueBatches()
    End Sub
End Class

''' <summary>The stores behind Globals (SQLite files), reduced to the calls area C makes; only the
''' query calls run, the others throw.</summary>
Friend Class DatabaseBase
    Protected connectionString As String
    Friend Function ExecuteQuery(ByVal sqlStatement As String, ByVal sqlParameters As List(Of Object), ByVal callingLine As Integer, Optional ByVal logErrors As Boolean = True) As DataTable
        Using conn As New System.Data.SQLite.SQLiteConnection(connectionString)
            conn.Open()
            Using cmd As New System.Data.SQLite.SQLiteCommand(sqlStatement, conn)
                If sqlParameters IsNot Nothing Then
                    For Each p In sqlParameters
                        cmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter With {.Value = p})
                    Next
                End If
                Dim dt As New DataTable
                Using r = cmd.ExecuteReader()
                    dt.Load(r)
                End Using
                Return dt
            End Using
        End Using
    End Function
    Friend Function Query(ByVal sqlStatement As String, ByVal sqlParameters As List(Of Object), ByVal callingLine As Integer, Optional ByVal logErrors As Boolean = True) As DataTable
        Return ExecuteQuery(sqlStatement, sqlParameters, callingLine)
    End Function
    Friend Function anb(ByVal sqlStatement As String, ByVal sqlParameters As List(Of Object), ByVal callingLine As Integer, Optional ByVal logErrors As Boolean = True) As DataTable
        Return ExecuteQuery(sqlStatement, sqlParameters, callingLine)
    End Function
    Friend Function ExecuteBatch(ParamArray args() As Object) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function openTable(ParamArray args() As Object) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function Exec(ParamArray args() As Object) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function ExecNonQueryCommand(ParamArray args() As Object) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function RunSql(ParamArray args() As Object) As Object
        Throw New NotSupportedException()
    End Function
    Friend Sub [Set](ParamArray args() As Object)
        Throw New NotSupportedException()
    End Sub
    Friend Sub Remove(ParamArray args() As Object)
        Throw New NotSupportedException()
    End Sub
    Friend Sub Flush()
        Throw New NotSupportedException()
    End Sub
    Friend Function Fetch(ParamArray args() As Object) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function Fetch(Of T)(ParamArray args() As Object) As T
        Throw New NotSupportedException()
    End Function
    Friend Function FindRecord(Of T)(ParamArray args() As Object) As T
        Throw New NotSupportedException()
    End Function
    Friend Function FetchList(Of T)(ParamArray args() As Object) As List(Of T)
        Throw New NotSupportedException()
    End Function
    Friend Function FetchFiltered(Of T)(ParamArray args() As Object) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function GetRecord(ParamArray args() As Object) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function GetRecord(Of T)(ParamArray args() As Object) As T
        Throw New NotSupportedException()
    End Function
    Friend Function [Get](ParamArray args() As Object) As Object
        Throw New NotSupportedException()
    End Function
    Friend Sub LogMessage(ParamArray args() As Object)
        Throw New NotSupportedException()
    End Sub
    Friend Function LoadPostBackupActions() As Object
        Throw New NotSupportedException()
    End Function
    Friend Function ExecuteScalarString(ParamArray args() As Object) As String
        Throw New NotSupportedException()
    End Function
End Class

Friend Class SchemaUpgradeScript
    Inherits DatabaseBase
    Friend Sub New(connectionString As Object)
        Me.connectionString = "Data Source=" & CStr(connectionString)
    End Sub
End Class

Partial Friend Module Globals
    Friend CurrentCompany As ZenneRo.Company = Nothing
    Friend Gateway As SchemaUpgradeScript = Nothing
    Friend Database As DatabaseBase = Nothing
    Friend PrimaryStore As DatabaseBase = Nothing
    Friend Reporting As DatabaseBase = Nothing
    Friend Cache As DatabaseBase = Nothing
    Friend Exporter As DatabaseBase = Nothing
    Friend Importer As Object = Nothing
End Module

Partial Friend Module ServerMessaging
    Friend NotInheritable Class Outcome
        Friend _succeeded As Boolean = False
        Friend _message As String = String.Empty
        Friend _code As Integer = -1
    End Class
End Module

Partial Friend Module WebappMessageProcessing
    Public Interface IWebResponseMessage
        Property operationSucceeded As Boolean
        Property errorMessage As String
    End Interface

    Partial Public Class PurchaseOrderApprovalMessage
        Public Property poId As Integer
        Public Property poVersion As Integer
        Public Property emailAddress As String
    End Class
End Module

Partial Friend Module JsonSettings
    Friend commonCodeLibrary As AdvantageCommonCode.AdvantageCommonCodeLibrary = Nothing
    Friend CurrentUser As Object = Nothing
    Friend CurrentLicence As Object = Nothing
End Module

Partial Friend Module WebappMessageProcessing
    Friend Function GetDocumentPath(document As Object) As String
        Throw New NotSupportedException()
    End Function
    Friend Sub EnqueueAttachmentDownloads(order As Object, companyNumber As Integer)
        Throw New NotSupportedException()
    End Sub
End Module

Friend Class AdvantageRepository
End Class

Partial Friend NotInheritable Class RetryingRunner
    Friend Shared Function ExecuteGuarded(ByVal work As WorkItem, ByVal moduleKind As ModuleNameHelper.ModuleKind, ByVal taskName As String, ByVal successMessage As String, ByVal failureMessage As String, ByVal companyId As Integer, ByVal context As IndexHolder, ByVal flag As Boolean) As ServiceState
        work()
        Return New ServiceState
    End Function
End Class

Partial Friend Module WebappMessageProcessing
    Partial Public Class PurchaseOrderApprovalMessage
        Public Property awaitingAuthorisationInGroupId As Integer
    End Class
End Module

' skeleton of CacheUpdateWorker.vb (CacheUpdateWorker)
Partial Friend NotInheritable Class CacheUpdateWorker
    Private unbroadcastWebappMessageCount As Integer
    Private unbroadcastWebappMessageTime As DateTime
    Friend Shared _wakeSignal As Threading.AutoResetEvent
    Private threadContext As IndexHolder
    Friend Sub New(ByVal serviceAssociatedWith As BackgroundServiceManagement.BackgroundService, ByVal threadContext As IndexHolder)
End Sub
    Friend Sub RunLoop()
Throw New NotSupportedException()
End Sub
    Private Sub backgroundScheduledItemProcessing()
Throw New NotSupportedException()
End Sub
    Private Sub backgroundScheduledItemProcessing(ByVal checkForCacheUpdatingOnly As Boolean)
Throw New NotSupportedException()
End Sub
    Private Sub webappBroadcastMessage(ByVal scheduledItems As List(Of ScheduledTask))
Throw New NotSupportedException()
End Sub
    Friend Shared Function LoadJobRows() As List(Of ScheduledTask)
Throw New NotSupportedException()
End Function
    Friend Sub RunJobIfScheduled(ByVal jobData As ScheduledTask)
Throw New NotSupportedException()
End Sub
    Private Sub scheduledItemRun(ByVal jobData As ScheduledTask)
Throw New NotSupportedException()
End Sub
    Private Sub updateSageUseTimeStamps()
Throw New NotSupportedException()
End Sub
    Private Sub updateSageUseTimeStamps(ByVal jobName As String, ByVal operationId As Integer, ByVal priorityCheckTime As Integer)
Throw New NotSupportedException()
End Sub
    Private Function checkIfAnyFilesToDownload(ByVal result As AttachedDocument, ByVal operationId As OperationId, ByVal relatedId As Integer, ByVal connectionId As Integer) As Boolean
Throw New NotSupportedException()
End Function
    Private Function checkIfAnyFilesRequireDownloading(ByVal result As AttachedDocument, ByVal operationId As OperationId, ByVal relatedObjectData As Object) As AttachedDocument
Throw New NotSupportedException()
End Function
    Private Function downloadDocumentsAndUpdateData(ByVal result As AttachedDocument, ByVal operationId As OperationId, ByVal relatedObjectData As Object, ByVal connectionId As Integer) As Boolean
Throw New NotSupportedException()
End Function
    Private Function accessRelatedObjectData(ByVal operationId As OperationId, ByVal relatedId As Integer, ByVal connectionId As Integer) As Object
Throw New NotSupportedException()
End Function
    Private Sub updateProcessedDataWithDownloadedFileName(ByVal operationId As OperationId, ByVal relatedObjectData As Object, ByVal downloadDetails As SaveFileInformation, ByVal attachedDocument As AttachedDocument, ByVal connectionId As Integer)
Throw New NotSupportedException()
End Sub
    Partial Friend NotInheritable Class JobContext
        Private _action As JobAction
        Private _task As ScheduledTask
        Private _moduleKind As ModuleNameHelper.ModuleKind
        Private _label As String
        Private _startMessage As String
        Private _endMessage As String
        Private _connectionId As Integer
        Private _threadContext As IndexHolder
        Private _timeout As TimeSpan
        Private _completed As Boolean
        Private _timedOut As Boolean
        Friend Shared _stopEvent As Threading.ManualResetEvent
        Friend Shared _doneEvent As Threading.ManualResetEvent
        Friend Shared _readyEvent As Threading.ManualResetEvent
        Private Sub New()
End Sub
        Friend NotInheritable Class JobTimeouts
            Friend Shared DefaultTimeout As TimeSpan
            Friend Shared ShortTimeout As TimeSpan
            Friend Shared CheckIntervalSeconds As Integer
            Friend Shared TimeoutSeconds As Integer
            Friend Shared ExtendedTimeout As TimeSpan
            Public Sub New()
End Sub
End Class
        Friend Delegate Sub JobAction()
End Class
End Class

' skeleton of StartupCoordinator.vb (StartupCoordinator, DocumentCreationRequest, ValidationException, ErrorMessageBuilder)
Friend NotInheritable Class StartupCoordinator
    Friend Company As ZenneRo.Company
<ThreadStatic>
    Private Shared _currentCompanyId As Integer
    Private Shared _orchestrator As StartupCoordinator
    Private Shared serviceMutex As Mutex
    Friend Shared Sub SetThreadContext(context As IndexHolder)
Throw New NotSupportedException()
End Sub
    Friend Shared Sub SetThreadContext(companyId As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Function GetThreadContext() As IndexHolder
Throw New NotSupportedException()
End Function
    Friend Shared Sub Initialize()
Throw New NotSupportedException()
End Sub
    Private Shared Sub InitializeDatabase()
Throw New NotSupportedException()
End Sub
    Private Shared Sub CreateTableIfNotExists(Of T)(ByRef db As GenericCrud, key As String)
Throw New NotSupportedException()
End Sub
    Friend Shared Function HasTable(key As String) As Boolean
Throw New NotSupportedException()
End Function
    Private Shared Sub ActivateMutex()
Throw New NotSupportedException()
End Sub
    Private Shared Sub WaitForMutex()
Throw New NotSupportedException()
End Sub
    Friend Shared Function GetInstance() As StartupCoordinator
Throw New NotSupportedException()
End Function
    Friend Sub Shutdown()
Throw New NotSupportedException()
End Sub
End Class

Friend NotInheritable Class DocumentCreationRequest
    Private _documentToCreate As DocumentToCreate
    Private _invoiceId As String
    Private _paymentReference As String
    Private _paymentObject As Object
    Private _paymentDate As String
    Private _paymentType As String
    Private _paymentAmount As Object
    Private _companyId As String
    Private _autoClose As Integer
    Private _ledgerDocument As LedgerDocumentFunctions.LedgerDocument
    Public Sub New()
End Sub
    Public Property DocumentType2 As DocumentToCreate
Get
Throw New NotSupportedException()
End Get
Set
End Set
End Property
    Public Property Number2 As String
Get
Throw New NotSupportedException()
End Get
Set
End Set
End Property
    Public Property Reference2 As String
Get
Throw New NotSupportedException()
End Get
Set
End Set
End Property
    Public Property Payload As Object
Get
Throw New NotSupportedException()
End Get
Set
End Set
End Property
    Public Property Customer2 As String
Get
Throw New NotSupportedException()
End Get
Set
End Set
End Property
    Public Property Supplier2 As String
Get
Throw New NotSupportedException()
End Get
Set
End Set
End Property
    Public Property Total2 As Object
Get
Throw New NotSupportedException()
End Get
Set
End Set
End Property
    Public Property Notes2 As String
Get
Throw New NotSupportedException()
End Get
Set
End Set
End Property
    Public Property Sequence2 As Integer
Get
Throw New NotSupportedException()
End Get
Set
End Set
End Property
    Public Property LinkedLedgerDocument2 As LedgerDocumentFunctions.LedgerDocument
Get
Throw New NotSupportedException()
End Get
Set
End Set
End Property
End Class

Public NotInheritable Class ValidationException
    Inherits Exception
    Public Sub New(message As String)
MyBase.New(message)
End Sub
End Class

Friend NotInheritable Class ErrorMessageBuilder
    Friend Shared Function ResolveMessageText(key As String) As String
Throw New NotSupportedException()
End Function
    Friend Shared Function BuildMessage(errors As List(Of Tuple(Of String, String))) As String
Throw New NotSupportedException()
End Function
End Class

Partial Module JsonSettings
    Friend programDataPath As String = String.Empty
    Friend programDataAltPath As String = String.Empty
End Module

Friend Module ContextCleanup
    Friend Sub CloseConnection()
    End Sub
End Module

Partial Class ScheduledTask
    Friend Shared Dispatched As New List(Of String)
    Private code As String
    Private data As String
End Class

Partial Friend Class DatabaseBase
    Friend Function FetchByField(Of T)(table As String, field As String, value As String) As T
        Return Nothing
    End Function
    Friend Function getObjectById(Of T)(table As String, field As String, value As String) As T
        Return Nothing
    End Function
End Class

Partial Module WebappMessageProcessing
    Friend Sub ProcessOperationMessages(operationId As AdvantageCommonCode.Licencing.OperationId)
    End Sub
    Friend Sub PostDataToWebapp(websiteKey As String, base64Contents As String, objectType As String)
    End Sub
    Friend Sub SendWebTableUpdate(details As WebTableUpdateJobDetails, base64txt As String)
    End Sub
    Friend Function CompressGzip(bytes As Byte()) As Byte()
        Using mem As New IO.MemoryStream()
            Using gzip As New IO.Compression.GZipStream(mem, IO.Compression.CompressionMode.Compress, True)
                gzip.Write(bytes, 0, bytes.Length)
            End Using
            Return mem.ToArray()
        End Using
    End Function
    Public Class CreateContactMessage
        Public Property licenceId As Integer
        Public Property actCompanyName As String
        Public Property userId As Integer
        Public Property firstName As String
        Public Property surname As String
        Public Property emailAddress As String
    End Class
    Public Class WebTableUpdateJobDetails
        Public Property tableName As String
        Public Property updateType As String
        Public Property userEmailAddress As String
    End Class
End Module

Friend NotInheritable Class TransferRecord
    Inherits TransferObject
    Private m_RecordId As Guid
    Private m_CreatedAt As DateTime
    Private m_StatusCode As Short
    Public Function RecordId() As Guid
        Return m_RecordId
    End Function
    Public Sub RecordId(ByVal value As Guid)
        m_RecordId = value
    End Sub
    Public Function CreatedAt() As DateTime
        Return m_CreatedAt
    End Function
    Public Sub CreatedAt(ByVal value As DateTime)
        m_CreatedAt = value
    End Sub
    Public Function StatusCode() As Short
        Return m_StatusCode
    End Function
    Public Sub StatusCode(ByVal value As Short)
        m_StatusCode = value
    End Sub
End Class

Friend Module DatabaseHelpers
    Friend Function GetRecordValue(ByRef dbCommand As SqlClient.SqlDataReader, ByVal dataReader As IDataRecord, ByVal value As String, ByVal dataType As Type) As Object
        Dim i As Integer = dataReader.GetOrdinal(value)
        Return If(dataReader.IsDBNull(i), Nothing, dataReader.GetValue(i))
    End Function
    Friend Sub ReplaceNullParameters(ByRef cmd As SqlClient.SqlCommand)
        For Each param As SqlClient.SqlParameter In cmd.Parameters
            If param.Value Is Nothing Then param.Value = DBNull.Value
        Next
    End Sub
End Module

Partial Module Globals
    Friend Busy As Boolean = False
    Friend UserSession As Object = Nothing
End Module

Partial Module JsonSettings
    Friend cac As String
    Public executingFolder As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).Substring(6)
End Module

Friend NotInheritable Class FileHelpers
    Friend Shared Function UniqueFilePath(ByVal folderPath As String, ByVal fileName As String, ByVal extension As String, ByVal cnt As Integer) As String
        Dim cleanName As String = SanitizeFileName(fileName)
        Dim newFileName As String = folderPath & "\" & cleanName & extension
        ' The folder is created before the existence check so that the returned path can be
        ' written to straight away.
        SystemHelpers.EnsureDirectory(folderPath)
        While IO.File.Exists(newFileName)
            ' cnt is raised before use, so passing 0 makes the first alternative name use 1. The
            ' extension must include its dot.
            cnt += 1
            newFileName = folderPath & "\" & cleanName & "(" & cnt & extension
        End While
        Return newFileName
    End Function
    Friend Shared Sub WriteBytesToFile(ByRef b As Byte(), ByVal fileName As String)
        ' File.Create overwrites an existing file; a Nothing array leaves an empty file.
        Using fs As IO.FileStream = IO.File.Create(fileName)
            If b IsNot Nothing Then
                fs.Write(b, 0, b.Length)
            End If
        End Using
    End Sub
    Friend Shared Function SanitizeFileName(ByVal fileName As String) As String
        Dim invalidChars As Char() = IO.Path.GetInvalidFileNameChars()
        Dim replace As String = fileName
        For Each c As Char In invalidChars
            replace = replace.Replace(CStr(c), String.Empty)
        Next c
        Return replace
    End Function
End Class

Partial Class DatabaseBase
    ' SageDataCache2 overrides these two; area A's DatabaseBase does not declare them yet.
    Protected Overridable Sub CreateSchema()
    End Sub
    Protected Overridable Sub OnSchemaLoaded()
    End Sub
    Friend Sub New()
    End Sub
    Friend Sub New(ByVal pDatabaseName As String, ByVal pIsMySqlDatabase As Boolean)
    End Sub
    Friend Shared Function CreateMySqlParameter(ByRef pValue As Object) As MySql.Data.MySqlClient.MySqlParameter
        Throw New NotImplementedException()
    End Function
    Friend SchemaVersion As String
    Protected Function ColumnExists(ByVal tableName As String, ByVal columnName As String) As Boolean
        Throw New NotImplementedException()
    End Function
End Class
