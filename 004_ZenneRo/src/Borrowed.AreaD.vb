' Minimal copies of types owned by 001 and by areas A, B and C of 004, so that the area-D files
' compile in this branch. Dropped at merge in favour of the owners' classes; names and signatures
' follow the owners' files where those are visible.

Namespace Global.AdvantageCommonCode
    Friend Module DisplayDefaults
        Friend CurrentValue As String
    End Module

    Public Class Settings
        Private Shared currentSettings As Settings
        Private Property parameters As Dictionary(Of String, Parameter)
        Private Property globalParameterValues As Dictionary(Of String, String)
        Private settingsNameSpace As String
        Private _settingsFileName As String

        Private Sub New()
        End Sub

        Public Class Parameter
            Public key As String
            Public value As String
        End Class

        Public Enum SettingsSection
            GLOBALS = 1
        End Enum

        Public Enum ParameterType
            STR
        End Enum

        Public Shared Function addParameter(key As String, displayName As String, value As String, description As String, parameterType As ParameterType, isGlobalToSection As Boolean, isHiddenSetting As Boolean, section As SettingsSection, isEncrypted As Boolean, browseFilter As String) As Parameter
            Dim p As New Parameter With {.key = key, .value = value}
            currentSettings.parameters.Add(key, p)
            Return p
        End Function

        Public Shared Function getParameter(parameterName As String) As Parameter
            If currentSettings Is Nothing Then Return Nothing
            If Not currentSettings.parameters.ContainsKey(parameterName) Then Throw New FatalException("No parameter " & parameterName & " exists. Coding error.")
            Return currentSettings.parameters(parameterName)
        End Function

        Public Shared Function getValue(parameterName As String) As String
            If currentSettings Is Nothing Then Return String.Empty
            Return getParameter(parameterName).value
        End Function

        Public Shared Function getBooleanValue(parameterName As String) As Boolean
            If currentSettings Is Nothing Then Return False
            Return UCase(getParameter(parameterName).value) = "TRUE"
        End Function

        Public Shared Function getNumericValue(parameterName As String) As Integer
            If currentSettings Is Nothing Then Return Nothing
            Dim v As String = getParameter(parameterName).value
            Return If(IsNumeric(v), CInt(v), 0)
        End Function

        Public Shared Function getDateValue(parameterName As String) As Date
            Dim d As Date
            Date.TryParse(getParameter(parameterName).value, d)
            Return d
        End Function

        Public Shared Sub setValue(parameterName As String, parameterValue As String)
            If currentSettings Is Nothing Then Return
            getParameter(parameterName).value = parameterValue
        End Sub

        Public Shared Sub setValue(parameterName As String, parameterValue As Date)
            getParameter(parameterName).value = parameterValue.ToString
        End Sub

        Public Shared Sub updateSettings(Optional logFilePath As String = Nothing)
        End Sub

        Public Shared Sub saveSettings()
        End Sub
    End Class

    Public Module Licencing
        Public Enum OperationId
            ACT_SUPPORT_PORTAL_INTEGRATION = 60
            IXNOREX_HERALD_SAGE_INTEGRATION = 86
            DRALANIX_INTEGRATION = 99
            AUTOMATED_TRANSACTION_IMPORTER = 124
            PH_HULL_DAYBOOK_IMPORT_PROCESS = 125
            AUTOMATED_TRANSACTION_IMPORTER_ADVANCED = 138
        End Enum

        Public Class Operation
            Public id As Integer
            Public name As String
            Public Sub New(ByVal id As Integer, ByVal name As String)
                Me.id = id
                Me.name = name
            End Sub
            Public Shared Function getOperationById(ByVal opId As OperationId) As Operation
                Return New Operation(opId, opId.ToString())
            End Function
        End Class

        Public Class Licence
            Public id As Integer
            Private Shared theLicence As Licence = Nothing
            Public Shared Function getLicence() As Licence
                Return theLicence
            End Function
            Public licencedModules As New List(Of Object)
            Public Function isOperationLicensed(theOperation As Operation) As Boolean
                Return False
            End Function
            Public Shared Function checkLicence(ByVal logFilePath As String, ByVal productShortName As String) As Boolean
                Return False
            End Function
        End Class
    End Module

    Public Module SimpleExporter
        Public Sub writeCSV(Of T)(folderPath As String, records As List(Of T), recordTypeName As String, Optional fileNamePrefix As String = "",
                                  Optional timeStamp As DateTime = Nothing, Optional ByVal quoteAllFields As Boolean = False)
            Dim stamp As String = If(timeStamp > DateTime.MinValue, timeStamp.ToString("yyyy-MM-dd--HH-mm"), String.Empty)
            Dim props = GetType(T).GetProperties()
            Dim lines As New List(Of String) From {String.Join(",", props.Select(Function(p) p.Name))}
            For Each r In records
                lines.Add(String.Join(",", props.Select(Function(p) CStr(If(p.GetValue(r), "")))))
            Next
            IO.File.WriteAllLines(IO.Path.Combine(folderPath, stamp & fileNamePrefix & recordTypeName & ".csv"), lines)
        End Sub
    End Module
End Namespace

Friend Module EventLogWriter
    Friend Enum LogLevel
        Debug
        VBS_
        Info
        INF_
        Verbose
        Information
        Warning
        WRN_
        [Error]
        Err
        ERR_
        Critical
        Always
    End Enum

    Friend Sub WriteLog(ByVal level As LogLevel, ByVal message As String, ByVal eventId As UInt16, ByVal taskId As Short, ByVal transactionID As Int32)
        Trace.WriteLine(level.ToString() & ": " & message)
    End Sub
End Module

Friend Module Globals
    Friend CurrentCompany As ZenneRo.Company = Nothing
    Friend Database As SageDataCache2 = Nothing
    Friend SessionContext As ZenneRo.Company = Nothing
    Friend EntityRepository As SageDataCache2 = Nothing
End Module

Partial Friend Class Company
    Friend Function GetCompanyId() As Integer
        Return GetId()
    End Function
End Class

Friend Module JsonSettings
    Friend DefaultOptions As New Newtonsoft.Json.JsonSerializerSettings
    Friend BaseDirectory As String = String.Empty
    Friend BasePath As String = String.Empty
    Friend caa As String = String.Empty
End Module

Friend Class StartupCoordinator
    <ThreadStatic> Private Shared context As IndexHolder
    Friend Shared Sub SetThreadContext(context As IndexHolder)
        StartupCoordinator.context = context
    End Sub
    Friend Shared Function GetThreadContext() As IndexHolder
        Return context
    End Function
End Class

Friend Module ContextCleanup
    Friend Sub Run()
    End Sub
    Friend Sub Cleanup()
    End Sub
    Friend Sub bfu()
    End Sub
End Module

Friend Class CompanySettings
    Friend Shared Function BuildKeySuffix(ByVal pCompanyNo As Integer) As String
        Return If(pCompanyNo <= 0, "", "Company" & pCompanyNo)
    End Function
End Class

Friend Module DataHelpers
    Friend Function ReadValue(ByVal record As IDataRecord, ByVal index As Integer) As Object
        Return If(record.IsDBNull(index), Nothing, record.GetValue(index))
    End Function
End Module

Friend Module SystemHelpers
    Private rnd As New Random
    Friend Sub EnsureDirectory(ByVal path As String)
        IO.Directory.CreateDirectory(path)
    End Sub
    Friend Function NextRandom(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        Return rnd.Next(minValue, maxValue)
    End Function
End Module

Friend Module ModuleNameHelper
    Friend Enum ModuleKind
        PURCHASE_ORDER_PROCESSING
        CUSTOMER_PROCESSING
        TRANSACTION_IMPORTER
        PH_HULL_DAYBOOK_IMPORTER
    End Enum
End Module

Friend Class ScheduledTask
    Friend Shared Dispatched As New List(Of String)
    Private code As String
    Private data As String
    Friend Sub New(pCode As String, pEmailTo As String, pEmailType As ModuleNameHelper.ModuleKind)
        code = pCode
        data = pEmailTo
    End Sub
    Friend Function Dispatch(pRunThread As Boolean, pUserId As Integer) As ServiceState
        SyncLock Dispatched
            Dispatched.Add(code & "|" & data)
        End SyncLock
        Return New ServiceState
    End Function
End Class

Friend NotInheritable Class RetryingRunner
    Friend Delegate Sub WorkItem()
    Friend Shared Function ExecuteGuarded(ByVal work As WorkItem, ByVal moduleKind As ModuleNameHelper.ModuleKind, ByVal taskName As String, ByVal successMessage As String,
                                          ByVal failureMessage As String, ByVal companyId As Integer, ByVal context As IndexHolder, ByVal runInline As Boolean) As ServiceState
        work()
        Return New ServiceState
    End Function
End Class

Friend Module EmailDispatcher
    Friend Sub QueueEmail(ByVal orgSubject As String, ByVal orgBody As String, ByVal toAddresses As List(Of String), ByVal toName As String, ByVal orgHTMLBody As String, ByVal orgCCAddresses As List(Of String), ByVal replyToEmail As String, ByVal replyToName As String,
                          ByVal a As String, ByVal b As Integer, ByVal attachments As List(Of String), ByVal c As Boolean)
    End Sub
End Module

Friend Class InvalidRecordException
    Inherits Exception
    Friend Sub New(msg As String)
        MyBase.New(msg)
    End Sub
End Class

Friend Class DatabaseBase
    Friend Function ExecuteQuery(ByVal sqlStatement As String, ByVal sqlParameters As List(Of Object), ByVal callingLine As Integer) As DataTable
        Return New DataTable
    End Function
    Friend Function ExecuteBatch(ByVal sqlCommand As String, ByVal sqlParameters As List(Of Object), ByVal callingLine As Integer, ByVal b As Boolean) As PageState
        Return Nothing
    End Function
End Class

Friend Class SageDataCache2
    Inherits DatabaseBase
    Friend Function Fetch(Of T)(table As String, key As String) As T
        Return Nothing
    End Function
    Friend Function Fetch(table As String, key As String) As Boolean
        Return False
    End Function
    Friend Function FetchByField(Of T)(table As String, field As String, value As String) As T
        Return Nothing
    End Function
    Friend Function getObjectById(Of T)(table As String, field As String, value As String) As T
        Return Nothing
    End Function
    Friend Function FetchFiltered(Of T)(table As String, where As List(Of WhereClause), orderBy As String, dir As String, pageSize As Integer, offset As Integer, join As Object) As ItemState(Of T)
        Return Nothing
    End Function
End Class

Friend Class SageDataCache(Of T)
    Friend Shared Function Fetch(pObjectType As String) As T
        Return Nothing
    End Function
End Class

Partial Friend Class ItemState(Of T)
    Friend Function ToItemList() As List(Of T)
        Return New List(Of T)
    End Function
    Friend Function ToRecordList() As List(Of T)
        Return New List(Of T)
    End Function
End Class

Friend Class WhereClause
    Friend Sub New(field As String, value As Object, op As CustomerFunctions.WhereClauseComparisonOperator)
    End Sub
    Friend Sub SetFilterValue(value As Object)
    End Sub
End Class

Friend Module DataCacheClasses
    Friend Class ArrayContractResolver
        Inherits Newtonsoft.Json.Serialization.DefaultContractResolver
    End Class
End Module

Friend Module WebappMessageProcessing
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

Friend Class TransactionImporter
    Friend Headers As New List(Of HeaderData)
    Friend RejectedRows As New List(Of Object)
    Friend Sub ImportFile(path As String)
    End Sub
    Friend Function HasErrors() As Boolean
        Return False
    End Function
    Friend Function HasReferenceMatches() As Boolean
        Return False
    End Function
    Friend Function BuildExportDocument(path As String) As String
        Return String.Empty
    End Function
    Friend Function WriteTextFile(folder As String, path As String, text As String) As String
        Return String.Empty
    End Function
    Friend Sub WriteCsvFile(folder As String, path As String, rows As List(Of Object))
    End Sub
End Class

Friend Class TransactionCreator
    Public headers As List(Of HeaderData)
    Friend Sub New(headers As List(Of HeaderData), a As Boolean, b As Boolean, c As Object, d As Integer)
        Me.headers = headers
    End Sub
End Class

Friend Class HeaderData
    Public type As Integer
    Public splits As New List(Of SplitData)
    Friend Sub New()
    End Sub
    Friend Sub New(type As Integer, ref As String)
        Me.type = type
    End Sub
    Friend Sub createJournalInSage()
    End Sub
End Class

Friend Class SplitData
    Friend Sub New(a As String, b As Boolean, c As Decimal)
    End Sub
End Class

Friend Module CustomerFunctions
    Friend Enum WhereClauseComparisonOperator
        EQUALS
        GREATER_THAN_OR_EQUAL_TO
    End Enum

    Friend Class Customer
        Public ACCOUNT_REF As String
        Public NAME As String
        Public CONTACT_NAME As String
        Public TELEPHONE As String
        Public ADDRESS_1 As String
        Public ADDRESS_2 As String
        Public ADDRESS_3 As String
        Public ADDRESS_4 As String
        Public ADDRESS_5 As String
        Public E_MAIL As String
        Public ANALYSIS_1 As String
        Public CUSTOMER_CODE As String
        Public CREDIT_LIMIT As Decimal
        Public BALANCE As Decimal
        Public ACCOUNT_ON_HOLD As Boolean
        Friend Sub New()
        End Sub
        Friend Sub New(t As IxnorexCustomerTO)
        End Sub
        Friend Shared Function findByAccountRef(ref As String) As Customer
            Return Nothing
        End Function
        Friend Shared Function findByAnalysis1(ref As String) As Customer
            Return Nothing
        End Function
        Friend Shared Function customerCodeListContainsAccountRef(ref As String) As Boolean
            Return False
        End Function
        Friend Shared Function isCustomerListLoaded() As Boolean
            Return False
        End Function
        Friend Shared Sub setCustomers(list As List(Of Customer), a As Boolean, b As Boolean)
        End Sub
        Friend Sub ensureCustomerIsInList()
        End Sub
        Friend Sub createSalesRecord()
        End Sub
        Friend Sub updateSalesRecord(b As Boolean)
        End Sub
    End Class
End Module

Friend Module SupplierFunctions
    Friend Class SupplierCode
        Public ACCOUNT_REF As String
        Public NAME As String
        Public ADDRESS_1 As String
        Public ADDRESS_2 As String
        Public ADDRESS_3 As String
        Public ADDRESS_4 As String
        Public ADDRESS_5 As String
        Public ANALYSIS_1 As String
        Friend Shared Function findByAccountRef(ref As String) As SupplierCode
            Return Nothing
        End Function
    End Class
End Module

Friend Module ProductFunctions
    Friend Class ProductCode
        Public STOCK_CODE As String
        Public CUSTOM_1 As String
    End Class
End Module

Friend Module LedgerDocumentFunctions
End Module

Partial Friend Module LineItemFunctions
    Friend Class LineItem
        Public STOCK_CODE As String
        Public JOB_REFERENCE As String
        Public QTY_ORDER As Decimal
        Public QTY_DELIVERED As Decimal
        Public UNIT_PRICE As Decimal
        Public DUE_DATE As Date
        Public ITEM_NUMBER As Integer
        Public lineProduct As ProductFunctions.ProductCode
        Friend Sub New()
        End Sub
        Friend Sub New(owner As Object, Optional a As Object = Nothing, Optional b As Object = Nothing, Optional c As Object = Nothing, Optional d As Object = Nothing)
        End Sub
        Friend Sub setLineProduct(p As ProductFunctions.ProductCode)
            lineProduct = p
        End Sub
        Friend Sub changeInProduct(p As ProductFunctions.ProductCode, b As Boolean)
        End Sub
    End Class

    Partial Public Class IxnorexOrderLineTO
        Public Property urn As Integer
        Public Property lineId As Integer
        Public Property financeAccount As String
        Public Property custId As Integer
        Public Property company As String
        Public Property addressOne As String
        Public Property addressTwo As String
        Public Property addressThree As String
        Public Property addressFour As String
        Public Property addressFive As String
        Public Property email As String
        Public Property payType As String
        Public Property classification As Integer
        Public Property poNumber As String
        Public Property narrativeLine As String
        Public Property netAmount As Decimal
        Public Property quantity As String
        Public Property agencyAmount As Decimal
        Public Property vat As String
        Public Property publication As String
        Public Property dateOfInsert As Date
        Public Property operatorFromSQL As String
        Public Property salesRep As String
        Friend Sub New()
        End Sub
        Friend Shared Function callConstructor(record As IDataRecord) As IxnorexOrderLineTO
            Return New IxnorexOrderLineTO
        End Function
    End Class
End Module

Friend Module SalesOrderFunctions
    Friend Class SalesOrder
        Public ACCOUNT_REF As String
        Public lineItems As New List(Of LineItemFunctions.LineItem)
        Friend Sub New(line As LineItemFunctions.IxnorexOrderLineTO, ref As String)
        End Sub
        Friend Shared Function findByNotes1(n As String) As SalesOrder
            Return Nothing
        End Function
        Friend Sub createInvoice()
        End Sub
    End Class
End Module

Friend Module SalesInvoiceFunctions
    Friend Class Invoice
        Public ACCOUNT_REF As String
        Public lineItems As New List(Of LineItemFunctions.LineItem)
        Friend Sub New(line As LineItemFunctions.IxnorexOrderLineTO, ref As String)
        End Sub
        Friend Sub createInvoice()
        End Sub
    End Class
End Module

Friend Module PurchaseOrderFunctions
    Partial Friend Class PurchaseOrder
        Public id As Integer
        Public ACCOUNT_REF As String
        Public NAME As String
        Public ADDRESS_1 As String
        Public ADDRESS_2 As String
        Public ADDRESS_3 As String
        Public ADDRESS_4 As String
        Public ADDRESS_5 As String
        Public ANALYSIS_1 As String
        Public DUE_DATE As Date
        Public ORDER_NUMBER As String
        Public ORDER_NUMBER_AS_INTEGER As Integer
        Public TAKEN_BY As String
        Public FIRST_ITEM As Integer
        Public poVersion As Integer
        Public raisedByName As String
        Public raisedByEmailAddress As String
        Public awaitingAuthorisationInGroup As Integer
        Public poStatus As PurchaseOrderStatuses
        Public lineItems As New List(Of LineItemFunctions.LineItem)
        Friend Enum PurchaseOrderStatuses
            AwaitingAuthorisation
        End Enum
        Friend Sub calculateInvoiceTotals()
        End Sub
    End Class

    Friend Class PurchaseOrderUserRights
        Public Property emailAddress As String
        Public name As String
        Public userRightsSet As Boolean
        Public authorisationGroup As Integer
        Friend Function getName() As String
            Return name
        End Function
        Friend Function getInitials() As String
            Return String.Empty
        End Function
    End Class

    Friend Class PoDelivery
        Public lines As New List(Of PoDeliveryLine)
        Public supplierGrn As String
        Friend Sub New(poId As Integer, email As String, name As String, initials As String, deliveryDate As Date, orderDate As Date)
        End Sub
    End Class

    Friend Class PoDeliveryLine
        Friend Sub New(itemNumber As Integer, quantity As Decimal)
        End Sub
    End Class
End Module

Friend Module PurchaseOrderProcessing
    Friend Function LoadUserRights(rights As PurchaseOrderFunctions.PurchaseOrderUserRights, a As Object, companyId As Integer) As PurchaseOrderFunctions.PurchaseOrderUserRights
        Return rights
    End Function
    Friend Function LoadPurchaseOrderRecord(orderNumber As Integer, companyId As Integer) As PurchaseOrderFunctions.PurchaseOrder
        Return Nothing
    End Function
    Friend Sub DeliverPurchaseOrder(order As PurchaseOrderFunctions.PurchaseOrder, delivery As PurchaseOrderFunctions.PoDelivery, rights As PurchaseOrderFunctions.PurchaseOrderUserRights, companyId As Integer)
    End Sub
    Friend Sub ProcessPurchaseOrder(order As PurchaseOrderFunctions.PurchaseOrder, rights As PurchaseOrderFunctions.PurchaseOrderUserRights, companyId As Integer)
    End Sub
End Module

Partial Friend Module BackgroundServiceManagement
    Friend Class BackgroundService
        Friend serviceName As String
    End Class
End Module

Friend Module LicenceLookup
    Friend Function IsModuleLicensed(ByVal c As AdvantageCommonCode.Licencing.Operation) As Boolean
        Dim licence = AdvantageCommonCode.Licencing.Licence.getLicence()
        Return licence IsNot Nothing AndAlso licence.isOperationLicensed(c)
    End Function
End Module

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

Friend Module HttpRequester
    Friend Function SendJson(json As String) As String
        Return String.Empty
    End Function
End Module

Friend Module Sage50FileLayout
    Friend Enum Sage50AccountsDtaFile
        INVRECUR
    End Enum
End Module

Partial Public Class RecordFile
    Friend Shared Function OpenRecords(ByVal PsFilename As String, ByVal PoDatafile As Sage50FileLayout.Sage50AccountsDtaFile, ByVal PnFieldStartOffset As Integer, ByVal PnFieldLength As Integer) As List(Of Byte())
        Return New List(Of Byte())
    End Function
End Class

Public NotInheritable Class SageAccountsSession
    Friend Shared Function GetProductCode() As Integer
        Return 0
    End Function
End Class

Friend Module LedgerRecordReader
    Friend Function BuildAccountRecord(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module SageRecordParser
    Friend Function ReadLedgerAccount(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module SageRecordParser3
    Friend Function ParseContact(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module RecordParser
    Friend Function ParseContact(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module SageRecordParser4
    Friend Function ParseLedgerRecord(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module RecordParsers
    Friend Function ParseContact(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module SageRecordParser2
    Friend Function ParseLedgerEntry(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module SageRecordReader
    Friend Function BuildContactRecord(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module SageRecordMapper
    Friend Function MapCompanyRecord(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module RecordMapper
    Friend Function ReadContact(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module RecordLoader
    Friend Function LoadLedgerRecord(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module SageRecordMapper2
    Friend Function ParseAccount(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module

Friend Module RecordParser2
    Friend Function ParseContactRecord(data As Byte()) As ImportHelpers.ImportRecord
        Return New ImportHelpers.ImportRecord
    End Function
End Module
