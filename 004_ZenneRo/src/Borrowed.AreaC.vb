' Borrowed.AreaC.vb: copies of types owned by areas A, B and D of 004 (start, settings, stores, data layer,
' integrations), so that area C's files build before the owners' files do. The lead drops this file at merge
' in favour of the owners' types. Two parts:
' - by hand, above the skeletons: the types and members area C calls that no owner file declares yet
'   (what the owners must provide), with working queries on SQLite for Globals' stores and throwing bodies
'   elsewhere;
' - generated skeletons of the owners' files that area C calls (declarations as written there, bodies that
'   throw NotSupportedException; Sage50FileLayout.DateFromDayNumber and GetBaseDate keep their bodies).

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
Imports ZenneRo.Sage50FileLayout
Imports ZenneRo.AddressFunctions
Imports ZenneRo.BankFunctions
Imports ZenneRo.CategoryFunctions
Imports ZenneRo.CharityFundFunctions
Imports ZenneRo.ChartOfAccountsFunctions
Imports ZenneRo.CostCodeFunctions
Imports ZenneRo.CountryFunctions
Imports ZenneRo.CurrencyFunctions
Imports ZenneRo.CustomerFunctions
Imports ZenneRo.DepartmentFunctions
Imports ZenneRo.FinancialBudgetFunctions
Imports ZenneRo.GoodsNoteFunctions
Imports ZenneRo.LedgerDocumentFunctions
Imports ZenneRo.LineItemFunctions
Imports ZenneRo.NominalFunctions
Imports ZenneRo.PriceFunctions
Imports ZenneRo.ProductFunctions
Imports ZenneRo.ProjectFunctions
Imports ZenneRo.PurchaseOrderFunctions
Imports ZenneRo.SalesInvoiceFunctions
Imports ZenneRo.SalesOrderFunctions
Imports ZenneRo.SetupDataFunctions
Imports ZenneRo.StockUpdateFunctions
Imports ZenneRo.SupplierFunctions
Imports ZenneRo.TaxFunctions
Imports ZenneRo.TransactionFunctions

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

Partial Friend Module Constants
    Friend Enum ConnectionMode As Integer
        [Default] = 0
        ADVANTAGE
        All
        Automated
        BASIC
        CurrentME
        DATA
        DIRECTDATAACCESS
        Direct
        INTUIT_QBO
        LiveDatabase
        Local
        MINDEE
        Main
        NONE
        Normal
        SAGE_50_CLOUD
        SAGE_50_HOSTED
        SAGE_50_WEB
        SDO
        STANDARD
        STKP
        VBSCRIPT
        _MYOB
        act
        defaultConnection
        directFileAccess
        directory
        editOrNew
        live
        mdi
        odbc
        purchaseLedger
        sdk
        sdoAdmin
        sdoReadOnly
    End Enum

    Friend Enum LoadingMode As Integer
        Normal = 0
        All
        FULL
        LoadFull
        LoadIndexOnly
        STANDARD
        directFile
        sdo
    End Enum

    Friend Enum AccountType As Integer
        CUSTOMER = 0
        SUPPLIER = 1
        sdoCustomer = CUSTOMER
        sdoSupplier = SUPPLIER
        DocumentAccountCustomer = CUSTOMER
        DocumentAccountSupplier = SUPPLIER
        sales = CUSTOMER
        purchaseOrder = SUPPLIER
    End Enum

    Friend Enum NominalCategory As Integer
        Sales = 0
        Sale
        Purchase
        CostOfSales
        Expenditure
        Overheads
        OverheadCosts
        OtherIncome
        FixedAssets
        CurrentAssets
        CurrentLiabilities
        LongTermLiabilities
        CapitalReserves
        CapitalReservesLongTermLiabilities
        ControlAccounts
        ExpenseNominals
        Taxation
    End Enum

    Friend Enum StockMovementType As Integer
        GOODS_RECEIPT = 0
        PURCHASE_ORDER_AMENDMENT
        assemblePartTo
        assembleUsedTo
    End Enum

    Friend Enum SdoBudgetingType As Short
        sdoNominalStandard = 0
        sdoNominalAdvanced = 1
        sdoDepartment = 2
        sdoDepartmentAndNominal = 3
    End Enum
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
    Friend Sub WriteAuditEntry(ParamArray args() As Object)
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

Friend NotInheritable Class BorrowedSessionContext
    Friend Function GetCompanyId() As Integer
        Return If(Globals.CurrentCompany Is Nothing, 0, Globals.CurrentCompany.GetId())
    End Function
    Friend ReadOnly Property CurrentCompany As ZenneRo.Company
        Get
            Return Globals.CurrentCompany
        End Get
    End Property
    Friend ReadOnly Property Cache As DatabaseBase
        Get
            Return Globals.Cache
        End Get
    End Property
    Friend ReadOnly Property EntityRepository As DatabaseBase
        Get
            Return Globals.EntityRepository
        End Get
    End Property
End Class

Partial Friend Module Globals
    Friend CurrentCompany As ZenneRo.Company = Nothing
    Friend SessionContext As New BorrowedSessionContext
    Friend Gateway As SchemaUpgradeScript = Nothing
    Friend Database As DatabaseBase = Nothing
    Friend PrimaryStore As DatabaseBase = Nothing
    Friend Reporting As DatabaseBase = Nothing
    Friend Cache As DatabaseBase = Nothing
    Friend EntityRepository As DatabaseBase = Nothing
    Friend Exporter As DatabaseBase = Nothing
    Friend Importer As Object = Nothing
End Module



<Serializable()> Public MustInherit Class SageDataObject
    Friend isSelected As Boolean = False

    Public MustOverride Function toCode() As String

    Friend MustOverride Function getRecordNumber() As Integer

    Friend Delegate Function RecordStatusGetter(recordBytes As Byte()) As Object
    Friend Delegate Function KeyExtractor(recordBytes As Byte()) As Object
    Friend Delegate Function ValueExtractor(recordBytes As Byte()) As Object
    Friend Delegate Function ObjectFactory(productCode As Integer, recordBytes As Byte(), fieldValue As Object, recordNumber As Integer, isBatch As Boolean) As SageDataObject

    Friend Shared Function LoadBatch(maxObjectsToFind As Integer, sageDir As String, dataFileToRead As Integer, tableName As String, tableNumber As Integer, ByRef fieldFuncStrings As RecordStatusGetter, ByRef fieldFuncInts As KeyExtractor, ByRef fieldFuncBytes As ValueExtractor, ByRef makeDataObjectFunc As ObjectFactory) As SageDataBatch
        Throw New NotSupportedException("SageDataObject.LoadBatch")
    End Function
End Class

Friend NotInheritable Class SageDataBatch
End Class










Friend Module HttpRequester
    Friend Function rq(json As String) As String
        Throw New NotSupportedException("HttpRequester.rq")
    End Function
End Module

Partial Friend Module ServerMessaging
    Friend NotInheritable Class Outcome
        Friend _succeeded As Boolean = False
        Friend _message As String = String.Empty
        Friend _code As Integer = -1
    End Class
End Module

Public Module ServerJsonManipulation
    Public Class BasicRequestMessage
        Public Property version As Integer = 3
        Public command As String
        Public messageType As Integer
        Public userId As Integer
    End Class
End Module

Friend Module DataLoadFunctions
    Public Class RestrictionRules
        Public Property fieldName As String
        Public Property ruleType As RestrictionRuleType
        Public Property fieldValues As List(Of String) = Nothing
    End Class

    Public Enum RestrictionRuleType
        EQUALS = 0
        NOT_EQUAL_TO = 1
        CONTAINED_IN = 2
    End Enum
End Module

Friend NotInheritable Class ValueHolder
    Private _databaseServer As String
    Private _databaseName As String
    Friend Function GetPrimaryValue() As String
        Return _databaseServer
    End Function
    Friend Sub SetPrimaryValue(ByVal Value As String)
        _databaseServer = Value
    End Sub
    Friend Function GetSecondaryValue() As String
        Return _databaseName
    End Function
    Friend Sub SetSecondaryValue(ByVal Value As String)
        _databaseName = Value
    End Sub
End Class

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

Partial Friend Module BackgroundServiceManagement
    Public Class BackgroundService
        Public Property id As Integer
        Public Property serviceName As String
        Public Property serviceOn As Boolean
    End Class
End Module




Partial Friend Module GoodsNoteFunctions
    Partial Public Class GoodsReceivedNote
        Inherits LedgerDocumentFunctions.LedgerDocument
        Public Overrides Function toCode() As String
            Return Nothing
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            Return 0
        End Function
        Public Overrides Function Clone() As Object
            Return MemberwiseClone()
        End Function
    End Class
End Module

Partial Friend Module Constants
    Friend Enum StringConstants As Integer
        None = 0
    End Enum

    Friend Enum NumericConstants As Integer
        Record
        Transaction
        Header
        Lookup
        Setup
        Posting
        Other
        Update
    End Enum

    Friend NotInheritable Class ConstantHolder
        Private _layout As StringConstants
        Private _numeric As NumericConstants
        Friend Function GetLayout() As StringConstants
            Return _layout
        End Function
        Friend Sub SetLayout(value As StringConstants)
            _layout = value
        End Sub
        Friend Function GetNumeric() As NumericConstants
            Return _numeric
        End Function
        Friend Sub SetNumeric(value As NumericConstants)
            _numeric = value
        End Sub
    End Class
End Module

Friend NotInheritable Class WorkItem
    Private _sortOrder As Integer
    Private _maxAttempts As Integer
    Private _owner As SplitDetails.sPostingAmountType
    Private _isUrgent As Boolean
    Friend Sub New(ByVal sortOrder As Integer, ByVal maxAttempts As Integer, ByVal owner As SplitDetails.sPostingAmountType, Optional ByVal isUrgent As Boolean = False)
        _sortOrder = sortOrder
        _maxAttempts = maxAttempts
        _owner = owner
        _isUrgent = isUrgent
    End Sub
    Friend Function GetSortOrder() As Integer
        Return _sortOrder
    End Function
    Friend Function GetMaxAttempts() As Integer
        Return _maxAttempts
    End Function
    Friend Function GetOwner() As SplitDetails.sPostingAmountType
        Return _owner
    End Function
    Friend Function GetIsUrgent() As Boolean
        Return _isUrgent
    End Function
End Class

Friend Class ScheduledTask
    Friend Source As String
    Friend Destination As String
    Friend Target As ModuleNameHelper.ModuleKind
    Friend Sub New(pCode As String, pEmailTo As String, pEmailType As ModuleNameHelper.ModuleKind)
        Source = pCode
        Destination = pEmailTo
        Target = pEmailType
    End Sub
    Friend Function Dispatch(pRunThread As Boolean, pUserId As Integer) As ServiceState
        Return New ServiceState
    End Function
End Class




Partial Public Class RecordFile
    Friend Enum DataFileWriteMode
        autoDetect
        FileAndMemory
        FileOnly
        Overwrite
        Replace
        Update
    End Enum
End Class

Friend NotInheritable Class BankRemittanceData
End Class

Friend Module RecordHelpers
    Friend NotInheritable Class GenericRecord
    End Class
End Module

Public Class HeaderData
    Inherits SageDataObject
    Public Enum RequiredInformationCheck
        Spreadsheet
    End Enum
    Public Property ACCOUNT_REF As String
    Public Property AMOUNT_PAID As Decimal
    Public Property BANK_CODE As String
    Public Property [DATE] As Date
    Public Property DATE_DUE As Date
    Public Property DELETED_FLAG As Short
    Public Property DETAILS As String
    Public Property EURO_GROSS As Decimal
    Public Property FIRST_SPLIT As Integer
    Public Property FOREIGN_AMOUNT_PAID As Decimal
    Public Property FOREIGN_GROSS As Decimal
    Public Property FOREIGN_NET_AMOUNT As Decimal
    Public Property FOREIGN_RATE As Decimal
    Public Property FOREIGN_TAX_AMOUNT As Decimal
    Public Property INV_REF As String
    Public Property ISP_REFERENCE As String
    Public Property LAST_SPLIT As Integer
    Public Property NET_AMOUNT As Decimal
    Public Property NEXT_ACCOUNT As Integer
    Public Property NEXT_BANK As Integer
    Public Property NO_OF_SPLIT As Integer
    Public Property PAID_FLAG As Short
    Public Property POSTED_DATE As Date
    Public Property PREV_ACCOUNT As Integer
    Public Property PREV_BANK As Integer
    Public Property RECORD_MODIFY_DATE As Date
    Public Property TAX_AMOUNT As Decimal
    Public Property UNIQUE_REF As Integer
    Public Property username As String
    Public Property typeAsSdoInteger As Integer
    Public Property type As String
    Public Property typeName As String
    Public Property outstandingAmount As Decimal
    Public Property outstandingAmountForeign As Decimal
    Public Property numberOfDaysOutstanding As Integer
    Public Property headerRecordNumber As Integer
    Public Property currencyCode As String
    Public Property currencyId As Integer
    Public Property exchangeRate As Double
    Public Property ref As String
    Public Property BANK_CODE_AS_INTEGER As Integer
    Public Property splits As New List(Of SplitData)
    Friend Property spreadsheetRowNumber As Integer = -1
    Friend Property detailsTruncated As Boolean
    Friend Property extraRefTruncated As Boolean
    Friend Property refTruncated As Boolean
    Friend Property lineErrors As New List(Of String)
    Friend Property allocationRefs As List(Of String)
    Friend Property doReversal As Boolean
    Friend Property reversalDate As Date
    Friend Property linkToPoc As Boolean
    Friend Property savePostingNumbers As Boolean
    Public Overrides Function toCode() As String
        Return CStr(UNIQUE_REF)
    End Function
    Friend Overrides Function getRecordNumber() As Integer
        Return headerRecordNumber
    End Function
    Friend Function getNetAmount() As Decimal
        Return NET_AMOUNT
    End Function
    Friend Function getTaxAmount() As Decimal
        Return TAX_AMOUNT
    End Function
    Friend Shared Function getSdoIntegerForTypeString(typeString As String) As Integer
        Throw New NotSupportedException()
    End Function
    Friend Shared Function sdoIntegerToType(typeAsSdoInteger As Integer) As TransactionFunctions.TransactionTypeLabel
        Throw New NotSupportedException()
    End Function
    Friend Shared Function disallowedTransactionType(typeString As String) As Boolean
        Throw New NotSupportedException()
    End Function
    Friend Shared Function ensureTransactionImportsBalance(headers As List(Of HeaderData)) As List(Of String)
        Throw New NotSupportedException()
    End Function
    Friend Shared Function getHeaders(connectionMode As Constants.ConnectionMode, forceReload As Boolean) As List(Of HeaderData)
        Throw New NotSupportedException()
    End Function
    Friend Shared Function getHeaderDataByRecordNumber(recordNumber As Integer, forceReload As Boolean) As HeaderData
        Throw New NotSupportedException()
    End Function
    Friend Function checkAllRequiredInformationIsPresent(check As RequiredInformationCheck) As List(Of String)
        Throw New NotSupportedException()
    End Function
    Friend Function verifyAccountsExist() As List(Of String)
        Throw New NotSupportedException()
    End Function
    Friend Function reverseJournal(refPrefix As String, extraRefPrefix As String) As HeaderData
        Throw New NotSupportedException()
    End Function
    Friend Sub createSingleTransactionPostOnceLoggedOn()
        Throw New NotSupportedException()
    End Sub
End Class

Friend Module TransactionFunctions
    Friend Enum TransactionTypes
        sdoSI = 1
        sdoSC
        sdoSR
        sdoSA
        sdoSD
        sdoPI
        sdoPC
        sdoPP
        sdoPA
        sdoPD
        sdoBR
        sdoBP
        sdoCR
        sdoCP
        sdoVR
        sdoVP
        sdoCC
        sdoCD
    End Enum
    Friend NotInheritable Class TransactionTypeLabel
        Friend Property name As String
        Friend Property type As String
    End Class
    Friend NotInheritable Class TransactionTypeHelper
        Friend Shared Function isCreditDocument(t As TransactionTypes) As Boolean
            Throw New NotSupportedException()
        End Function
    End Class
    Friend NotInheritable Class Constants
        Friend Shared docTypesThatDoNotUseVatCodes As New List(Of String)
    End Class
    Friend cashTransactionTypes As New List(Of String)
    Friend duplicateReferenceWarningOptions As New List(Of String)
    Friend Function deq(value As String) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function DecodeTaxCode(value As String) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function IdentifyWarnings(connectionMode As ZenneRo.Constants.ConnectionMode, headers As List(Of HeaderData)) As List(Of String)
        Throw New NotSupportedException()
    End Function
    Friend Function ConsolidateHeaders(headers As List(Of HeaderData)) As List(Of HeaderData)
        Throw New NotSupportedException()
    End Function
End Module



Partial Friend Module Constants
    Friend Enum OpenMode2 As Integer
        sdoRead = 0
        sdoReadWrite = 1
        sdoWrite = 2
        sdoShareExclusive = 16
        sdoShareDenyWrite = 32
        sdoShareDenyRead = 48
        sdoShareDenyNone = 64
        sdoDelete = 512
        sdoCreate = 4096
        sdoExist = 16384
    End Enum
    Friend Enum SdoStockItemType As Short
        sdoStockItem = 0
        sdoNonStockItem = 1
        sdoServiceItem = 2
    End Enum
    Friend NotInheritable Class CursorNames
        Friend Const zzCurrencyNames As String = "zzCurrencyNames"
    End Class
    Friend NotInheritable Class Sage50Fields
        Friend Const ZZCurrencyNames_ZSCURC As String = "ZSCURC"
        Friend Const ZZCurrencyNames_ZSRATEC As String = "ZSRATEC"
        Friend Const ZZCurrencyNames_ZSNMC As String = "ZSNMC"
        Friend Const ZZCurrencyNames_ZSSYMC As String = "ZSSYMC"
    End Class
    Friend NotInheritable Class SettingsKeys
        Friend Const disableDirectFileAccess As String = "disableDirectFileAccess"
    End Class
    Friend NotInheritable Class Sage50
        Friend NotInheritable Class SettingsKeys
            Friend Const advDataFolder As String = "advDataFolder"
        End Class
    End Class
    Friend NotInheritable Class sf
        Friend Const DiskDB As String = "DEPARTM"
    End Class
    Friend Const customLineItemStockCode As String = "customLineItemStockCode"
    Friend Const purchaseOrderNotFoundPrefix As String = "purchaseOrderNotFoundPrefix"
    Friend Const notFoundSuffix As String = "notFoundSuffix"
End Module

''' <summary>Record lookups by table and key, and the accounting session's close.</summary>
Friend NotInheritable Class RecordLookupCache
    Friend Function FindRecord(tableName As String, key As String) As Object
        Throw New NotSupportedException()
    End Function
    Friend Sub Reset()
    End Sub
    Friend Sub CloseAccountingSoftware()
        Throw New NotSupportedException()
    End Sub
End Class

Partial Public Module RecordExceptions
    Friend ReadOnly EmptyPlaceholder As New RecordLookupCache
End Module

Friend Module Payload
    Friend Function SendPostRequest(json As String) As String
        Throw New NotSupportedException()
    End Function
End Module

Friend Module LicenceChecker
    ''' <summary>Refuses: the licence is not checked in this copy.</summary>
    Friend Function IsModuleLicensed(operation As Object) As Boolean
        Return False
    End Function
End Module

Partial Friend Module JsonSettings
    Friend caj As Object = Nothing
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

Partial Friend Module BackgroundServiceManagement
    Friend Sub EnableService(ParamArray args() As Object)
        Throw New NotSupportedException()
    End Sub
    Friend Sub DisableService(ParamArray args() As Object)
        Throw New NotSupportedException()
    End Sub
End Module

Partial Module Sage50FileLayout
    Friend Enum Sage50BankDataFile
        FIRSTSPLIT
        LASTSPLIT
        NOOFSPLIT
        NOOFTRAN
        FOREIGN_BALANCE
    End Enum
End Module

Partial Module PurchaseOrderFunctions
    Public Class PurchaseOrderEmail
        Public Property po As PurchaseOrder
        Public Property emailType As PurchaseOrderEmailType
    End Class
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

Partial Friend Module GoodsNoteFunctions
    Partial Public Class GoodsReceivedNote
        Friend Shared Sub deleteRecordByRecordNumber(recordNumber As Integer)
            Throw New NotSupportedException()
        End Sub
    End Class
End Module

Partial Module ImportHelpers
    Partial Public NotInheritable Class ImportRecord
        Friend Shared Function getSubscribedPriceModuleItems(dataFile As Sage50FileLayout.Sage50AccountsDtaFile) As List(Of ImportRecord)
            Throw New NotSupportedException()
        End Function
        Friend Function GetInvRecurAddress() As Integer
            Throw New NotSupportedException()
        End Function
    End Class
End Module

' ==== Skeletons of the owners' declarations (generated; bodies throw NotSupportedException) ====
' skeleton of Sage50FileLayout.vb
Module Sage50FileLayout
    Friend Enum Sage50AccountsDtaFile
ACCESSDATA
ACCOUNT
ASTDATA
ASTCAT
BANK
BNKINDEX
BNKREMDA
BNKREMIX
CATEGORY
CHECK_DATA
CNTHISDA
CNTHISIX
COA
COMDA
COMMUNICATION_ADDRESS
COMMUNICATION_ADDRESS_INDEX
COUNTRY
CURRENCY
DEPARTM
FINBDG
FINBDGIX
FINBDGNOMIX
FUND
FUNDIDX
GDNDATA
GNDATA
GNINDEX
HEADER
INVINDEX
INVITEM
INVOICE
INVRECIT
INVRECUR
NOMINAL
NOMINDEX
PCCOSTCD
PCONTRNS
PCONTRNX
PCSTAT
PCTRANIX
PCTRANS
PCTRNAIX
PCTRNCIX
PCTRNPIX
PCTRNPOX
PCTRNSAX
PCTRNSIX
POPRECIT
POPRECUR
PRICE
PRICEIDX
PRLST
PRLSTIDX
PROJIX
PROJECT
PUOINDEX
PUOITEM
PUORDER
PURCHASE
PURCHASEDA_ACCOUNT_INDEX
PURDA
PURDAIDX
PURINDEX
RECUR
QUEUE
SALDA
SALDAIDX
SALES
SALESDA_ACCOUNT_INDEX
SALINDEX
SAOINDEX
SAORDER
SAOITEM
SETUP
SOPRECIT
SOPRECUR
SPLIT
SPLITIDX
STKACTIVEIDX
STKCAT
STKINDEX
STKTRANS
STOCK
TABLEMETADATA
USAGE
End Enum
    Private mBaseDate As DateTime
    Sub New()
End Sub
    Friend Function GetBaseDate() As DateTime
        Return mBaseDate
End Function
    Friend Sub SetBaseDate(ByVal Value As DateTime)
Throw New NotSupportedException()
End Sub
    Friend Function GetRecordSize(ByVal FileName As Sage50AccountsDtaFile) As Integer
Throw New NotSupportedException()
End Function
    Friend Enum RecordKind
ACCOUNT_CATEGORY_KEY = 0
ACCOUNT_NO = 1
ACCOUNT_CONTACT = 2
BANK_ACCOUNT = 3
CATEGORY_KEY = 4
COMPANY_ADDRESS = 5
COMPANY_PHONE = 6
COMPANY_NAME = 7
CUSTOMER_CATEGORY_KEY = 8
CUSTOMER_ADDRESS = 9
CUSTOMER_PHONE = 10
ACCOUNT_SALES = 47
ACCOUNT_PURCHASE = 48
BANK_FINANCE_ACCOUNT = 49
STOCK_CATEGORY_KEY = 56
CURRENCY_RECORD = 57
ADJUSTMENT = 58
PRICE_LIST_INDEX = 59
End Enum
    Friend Function GetRecordSizeByKind(ByVal iFieldKey As RecordKind) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetFieldWidth(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetSecondaryFieldWidth(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetSmallFieldWidth(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetVersionedOffset(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetLegacyOffset(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetLedgerFieldSize(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetTransactionFieldSize(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetCompanyFieldSize(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetCheckFlagSize(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetCheckFlagSizeAlt(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetSmallFlagSize(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetTinyFlagSize(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetOptionFieldSize(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetBooleanFieldSize(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetFlagOnlySize(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetEmptyFieldSize(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetNullFieldSize(ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Sub WriteFixedString(ByRef Buffer As Byte(), ByVal Value As String, ByVal Offset As Integer, ByVal Length As Integer)
Throw New NotSupportedException()
End Sub
    Friend Sub WriteUInt16(ByRef Buffer As Byte(), ByVal Value As UShort, ByVal Offset As Integer)
Throw New NotSupportedException()
End Sub
    Friend Sub WriteInt32(ByRef Buffer As Byte(), ByVal Value As Integer, ByVal Offset As Integer)
Throw New NotSupportedException()
End Sub
    Friend Sub WriteDouble(ByRef Buffer As Byte(), ByVal Value As Double, ByVal Offset As Integer)
Throw New NotSupportedException()
End Sub
    Friend Sub WriteDayNumber(ByRef Buffer As Byte(), ByVal Value As DateTime, ByVal Offset As Integer)
Throw New NotSupportedException()
End Sub
    Friend Sub WriteOADate(ByRef Buffer As Byte(), ByVal Value As DateTime, ByVal Offset As Integer)
Throw New NotSupportedException()
End Sub
    Friend Function ReadUInt16(ByVal Data As Byte(), ByVal Offset As Integer) As UShort
Throw New NotSupportedException()
End Function
    Friend Function ReadInt16(ByVal Data As Byte(), ByVal Offset As Integer) As Short
Throw New NotSupportedException()
End Function
    Friend Function ReadInt32(ByVal Data As Byte(), ByVal Offset As Integer) As Integer
Throw New NotSupportedException()
End Function
    Friend Function ReadUInt64(ByVal Data As Byte(), ByVal Offset As Integer) As ULong
Throw New NotSupportedException()
End Function
    Friend Function GetInt32Bytes(ByVal Value As Integer) As Byte()
Throw New NotSupportedException()
End Function
    Friend Function GetFixedStringBytes(ByVal Value As String, ByVal Length As Integer) As Byte()
Throw New NotSupportedException()
End Function
    Friend Function BytesEqual(ByVal First As Byte(), ByVal Second As Byte()) As Boolean
Throw New NotSupportedException()
End Function
    Friend Sub ClearBytes(ByRef Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer)
Throw New NotSupportedException()
End Sub
    Friend Sub FillBytes(ByRef Buffer As Byte(), ByVal Offset As Integer, ByVal Count As Integer, ByVal Value As Byte)
Throw New NotSupportedException()
End Sub
    Friend Function ReadCp1252String(ByVal Data As Byte(), ByVal Offset As Integer, ByVal Length As Integer) As String
Throw New NotSupportedException()
End Function
    Friend Function ReadDouble(ByVal Data As Byte(), ByVal Offset As Integer) As Double
Throw New NotSupportedException()
End Function
    Friend Function ReadOADate(ByVal Data As Byte(), ByVal Offset As Integer) As DateTime
Throw New NotSupportedException()
End Function
    Friend Function ReadDate(ByVal Data As Byte(), ByVal Offset As Integer) As DateTime
Throw New NotSupportedException()
End Function
    Friend Function DateFromDayNumber(ByVal DayNumber As UShort) As DateTime
        Dim Value As DateTime
        Try
            Value = GetBaseDate().AddDays(DayNumber)
        Catch ex As Exception
            ' The fallback is the literal default base, not GetBaseDate(). After SetBaseDate it
            ' can differ from the base used for every other conversion.
            Value = New DateTime(1969, 12, 31, 0, 0, 0)
        End Try
        Return Value
End Function
    Friend Function ToDayNumber(ByVal Value As DateTime) As UShort
Throw New NotSupportedException()
End Function
    Friend Function GetFieldSize(ByVal TableName As String, ByVal FieldName As String) As Integer
Throw New NotSupportedException()
End Function
    Friend Function GetVersionSizeAdjust(ByVal Version As Integer) As Integer
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageAccountsSession.vb
Public NotInheritable Class SageAccountsSession
	Friend Shared SessionTimeout As TimeSpan
	Private Shared advDBSQL As List(Of Short)
	Private Shared advDBBDE As List(Of Short)
	Friend Shared ShortTimeoutSeconds As Integer
	Friend Shared MediumTimeoutSeconds As Integer
	Friend Shared LongTimeoutSeconds As Integer
	Private Shared usesMultiInstanceSage As Boolean
	Private Shared supportedMultiInstanceYears As List(Of Integer)
	Private Shared requiresNonEnterpriseSage As Boolean
	Private Shared supportedNonEnterpriseSageProductTypes As List(Of Integer)
	Private _accountingSoftware As ZenneRo.Constants.ConnectionMode
	Private Shared sageExecutable As String
	Private Shared _instance As SageAccountsSession
	Private accountingSoftwareInterface As Object
	Private workspaces As Object
	Private connection As Object
	Private exclusiveConnection As Object
	Private sageLockFileExists As Boolean
	Private MYOBLockFileExists As Boolean
	Private productYear As Integer
	Shared Sub New()
End Sub
	Public Sub New()
End Sub
	Friend Shared Function IsCompanyCheckEnabled() As Boolean
Throw New NotSupportedException()
End Function
	Friend Shared Sub SetCompanyCheckEnabled(ByVal state As Boolean)
Throw New NotSupportedException()
End Sub
	Friend Shared Function GetAllowedCompanyIds() As List(Of Integer)
Throw New NotSupportedException()
End Function
	Friend Shared Sub SetAllowedCompanyIds(ByVal values As List(Of Integer))
Throw New NotSupportedException()
End Sub
	Friend Shared Function IsFlagCheckEnabled() As Boolean
Throw New NotSupportedException()
End Function
	Friend Shared Sub SetFlagCheckEnabled(ByVal state As Boolean)
Throw New NotSupportedException()
End Sub
	Friend Shared Function GetAllowedFlags() As List(Of Integer)
Throw New NotSupportedException()
End Function
	Friend Shared Sub SetAllowedFlags(ByVal values As List(Of Integer))
Throw New NotSupportedException()
End Sub
	Friend Function GetConnectionMode() As ZenneRo.Constants.ConnectionMode
Throw New NotSupportedException()
End Function
	Friend Sub SetConnectionMode(ByVal _accountingSoftware As ZenneRo.Constants.ConnectionMode)
Throw New NotSupportedException()
End Sub
	Private Shared ReadOnly Property exe() As String
Get
Throw New NotSupportedException()
End Get
End Property
	Private Shared Sub setSageExecutableFilename(ByVal fileName As String)
Throw New NotSupportedException()
End Sub
	Friend Shared Sub ApplyActiveSettingsKey(ByVal fileName As String)
Throw New NotSupportedException()
End Sub
	Friend Shared Function GetSettingsKeyName() As String
Throw New NotSupportedException()
End Function
	Private Sub setLockFileExists(ByVal wasExcluded As Boolean, ByVal state As Boolean)
Throw New NotSupportedException()
End Sub
	Private Function sageLockFileIsExcluded(ByVal wasExcluded As Boolean) As Boolean
Throw New NotSupportedException()
End Function
	Friend Shared Function GetHandle(ByVal wasExcluded As Boolean, ByVal recreateIfDeadObjectExceptionEncountered As Boolean) As Object
Throw New NotSupportedException()
End Function
	Friend Shared Function GetSageObject() As Object
Throw New NotSupportedException()
End Function
	Friend Shared Function GetProductCode() As Integer
Throw New NotSupportedException()
End Function
	Friend Shared Function GetVersionSuffix() As String
Throw New NotSupportedException()
End Function
	Friend Shared Function ReadCurrentSettingsKey() As String
Throw New NotSupportedException()
End Function
	Friend Shared Function ReadProductSettingsKey() As String
Throw New NotSupportedException()
End Function
	Friend Shared Function ReadLegacySettingsKey() As String
Throw New NotSupportedException()
End Function
	Friend Shared Sub ConnectSession(ByVal _accountingSoftware As ZenneRo.Constants.ConnectionMode, ByVal settingsFromAccountingDBInstance As Boolean, ByVal referenceNumber As Short, ByVal referenceSubNumber As Integer, ByVal wasExclusive As Boolean, ByVal errorOnExclusiveFailure As Boolean)
Throw New NotSupportedException()
End Sub
	Friend Shared Sub InitialiseSession(ByVal _accountingSoftware As ZenneRo.Constants.ConnectionMode, ByVal dbPath As String, ByVal username As String, ByVal password As String, ByVal settingsSecure As Boolean, ByVal referenceNumber As Short, ByVal referenceSubNumber As Integer, ByVal wasExclusive As Boolean)
Throw New NotSupportedException()
End Sub
	Private Shared Sub setAccountsDB(ByVal name As String, ByVal wasExclusive As Boolean)
Throw New NotSupportedException()
End Sub
	Private Shared Sub setLogon(ByVal settingsSecure As Boolean, ByVal referenceNumber As Short, ByVal referenceSubNumber As Integer, ByVal wasExclusive As Boolean)
Throw New NotSupportedException()
End Sub
	Private Sub checkRegistration(ByVal settingsSecure As Boolean, ByVal referenceNumber As Short, ByVal referenceSubNumber As Integer)
Throw New NotSupportedException()
End Sub
	Private Shared Sub checkBlockedModes(ByVal _accountingSoftware As ZenneRo.Constants.ConnectionMode)
Throw New NotSupportedException()
End Sub
	Private Shared Sub checkShareFlags(ByVal wasExclusive As Boolean)
Throw New NotSupportedException()
End Sub
	Private Sub loadAccountsDB(ByVal name As String)
Throw New NotSupportedException()
End Sub
	Friend Shared Function ReadSettingsFileMarker(ByVal connFile As String) As String
Throw New NotSupportedException()
End Function
	Friend Shared Function ReadDtaHeader(ByVal connFile As String) As String
Throw New NotSupportedException()
End Function
	Private Shared Sub setLockFile(ByVal dbPath As String, ByVal name As String, ByVal referenceNumber As Short)
Throw New NotSupportedException()
End Sub
	Friend Shared Sub ValidateQueueRecords(ByVal dbPath As String, ByVal referenceNumber As Short)
Throw New NotSupportedException()
End Sub
	Private Shared Function isLockFileDeleted(ByVal recordNumber As Short) As Boolean
Throw New NotSupportedException()
End Function
	Friend Shared Function IsLicenced() As Boolean
Throw New NotSupportedException()
End Function
	Friend Shared Function ValidateLicence(ByVal serialNumber As String, ByVal keyCode As String) As Boolean
Throw New NotSupportedException()
End Function
	Friend Shared Sub ReleaseSession(ByVal wasExcluded As Boolean, ByVal resetConnExcluded As Boolean, ByVal logout As Boolean)
Throw New NotSupportedException()
End Sub
	Private Sub releaseLockFile(ByVal releaseObjects As Boolean, ByVal wasExclusive As Boolean)
Throw New NotSupportedException()
End Sub
	Friend Shared Sub ResetSession()
Throw New NotSupportedException()
End Sub
	Friend Shared Sub LogoutOfCompany(ByVal referenceNumber As Short, ByVal username As String, ByVal referenceSubNumber As Integer)
Throw New NotSupportedException()
End Sub
	Private Sub throwLogonError(ByVal referenceNumber As Short, ByVal username As String, ByVal referenceSubNumber As Integer)
Throw New NotSupportedException()
End Sub
End Class
' skeleton of RecordFile.vb
Partial Public Class RecordFile
    Private _fileName As String
    Private _tempFileName As String
    Private _recordLength As Integer
    Friend _isLoaded As Boolean
    Friend _records As List(Of Byte())
    Private _isIndexed As Boolean
    Friend _indexedRecords As SortedList(Of String, Byte())
    Friend _keyedRecords As SortedList(Of RecordKey, Byte())
    Protected Sub New()
End Sub
    Public Sub New(ByVal PsFileName As String, ByVal PnRecordLength As Integer)
End Sub
    Public Sub New(ByVal PsDatafileName As String, ByVal PsTempFilename As String, ByVal PnRecordLength As Integer)
MyBase.New()
End Sub
    Private Sub TestOpen()
Throw New NotSupportedException()
End Sub
    Public Function GetRecordCount() As Long
Throw New NotSupportedException()
End Function
    Public Function ReadRecords(ByVal PnFieldOffset As Integer, ByVal PnFieldLength As Integer) As List(Of Byte())
Throw New NotSupportedException()
End Function
    Public Sub ReadRecordRange(ByVal PnFieldOffset As Integer, ByVal PnFieldLength As Integer)
Throw New NotSupportedException()
End Sub
    Friend Function ReadRecordsAt(ByVal PoList As List(Of Integer)) As Dictionary(Of Integer, Byte())
Throw New NotSupportedException()
End Function
    Private Function ReadSortedRecords(ByVal PnFieldOffset As Integer, ByVal PnFieldLength As Integer) As SortedList(Of String, Byte())
Throw New NotSupportedException()
End Function
    Public Function ReadRecord(ByVal PnRecord As Long) As Byte()
Throw New NotSupportedException()
End Function
    Public Function TryReadRecords(ByVal PoRecords As List(Of Integer)) As List(Of Byte())
Throw New NotSupportedException()
End Function
    Public Function FindRecords(ByVal PoValues As HashSet(Of Integer), ByVal PnFieldOffset As Integer) As List(Of Byte())
Throw New NotSupportedException()
End Function
    Public Function FindRecordValue(ByVal PsTargetValue As String, ByVal PnStartOffset As Integer, ByVal PnFieldLength As Integer, ByVal PnReturnOffset As Integer) As Integer
Throw New NotSupportedException()
End Function
    Friend Sub AppendRecord(ByVal PoBuffer() As Byte, ByVal PnWriteType As DataFileWriteMode)
Throw New NotSupportedException()
End Sub
    Friend Sub WriteRecord(ByVal PoBuffer() As Byte, ByVal PnRecord As Long, ByVal PnWriteType As DataFileWriteMode)
Throw New NotSupportedException()
End Sub
    Public Sub DeleteRecord(ByVal PnRecordNumber As Long)
Throw New NotSupportedException()
End Sub
    Public Sub RewriteRecordField(ByVal PnRecordNumber As Long, ByVal PnFieldOffset As Integer)
Throw New NotSupportedException()
End Sub
    Friend Function TryScrambleRecord(ByVal PnRecord As Integer, ByVal PyStatus As Byte) As Boolean
Throw New NotSupportedException()
End Function
    Friend Sub RebuildStringIndex(ByVal PnFieldOffset As Integer, ByVal PnFieldLength As Integer)
Throw New NotSupportedException()
End Sub
    Friend Sub RebuildKeyIndex(ByVal PnSegmentOffset As Integer, ByVal PnTotalOffset As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Function FindFirstMatch(ByVal PoList As List(Of Byte()), ByVal PsKey As String, ByVal PnStartOffset As Integer, ByVal PnFieldLength As Integer) As SearchResult
Throw New NotSupportedException()
End Function
    Friend Sub Save()
Throw New NotSupportedException()
End Sub
    Friend Shared Function GetDataDirectory() As String
Throw New NotSupportedException()
End Function
    Friend Sub LoadAll(ByVal PnOffset As Integer, ByVal PnLength As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Function OpenRecords(ByVal PsFilename As String, ByVal PoDatafile As Sage50AccountsDtaFile, ByVal PnFieldStartOffset As Integer, ByVal PnFieldLength As Integer) As List(Of Byte())
Throw New NotSupportedException()
End Function
    Friend Function LoadWithRetry(ByVal PnFieldStartOffset As Integer, ByVal PnFieldLength As Integer) As List(Of Byte())
Throw New NotSupportedException()
End Function
    Friend Shared Function ReadIndexedRecords(ByVal PsFilename As String, ByVal PoDatafile As Sage50AccountsDtaFile, ByVal poList As List(Of Integer)) As Dictionary(Of Integer, Byte())
Throw New NotSupportedException()
End Function
    Public Shared Function ReadBytes(ByRef roInput As FileStream, ByVal PnOffset As Integer, ByVal PnLength As Integer) As Byte()
Throw New NotSupportedException()
End Function
    Private NotInheritable Class PrefixedStringComparer
        Implements IComparer(Of String)
        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements System.Collections.Generic.IComparer(Of String).Compare
Throw New NotSupportedException()
End Function
End Class
    Friend NotInheritable Class SearchResult
        Friend Found As Boolean
        Friend Record() As Byte
        Friend Index As Integer
End Class
    Partial Public NotInheritable Class RecordKey
        Implements IComparable(Of RecordKey)
        Private _segmentValue, _totalValue As Integer
        Public Function CompareTo(ByVal other As RecordKey) As Integer Implements System.IComparable(Of RecordKey).CompareTo
Throw New NotSupportedException()
End Function
End Class
End Class
' skeleton of DataHelpers.vb
Public Module DataHelpers
    Public Function DeepClone(Of T)(ByVal source As T) As T
Throw New NotSupportedException()
End Function
    Friend Function RoundToCents(ByVal value As Decimal) As Decimal
Throw New NotSupportedException()
End Function
    Friend Function JoinList(Of T)(ByVal items As List(Of T)) As String
Throw New NotSupportedException()
End Function
    Friend Function JoinWithSeparator(Of T)(ByVal items As List(Of T), ByVal separator As String) As String
Throw New NotSupportedException()
End Function
    Friend Function RoundQuantity(ByVal value As Decimal) As Decimal
Throw New NotSupportedException()
End Function
    Friend Function QuantityFromDouble(ByVal value As Double) As Decimal
Throw New NotSupportedException()
End Function
    Friend Function RoundUnitPrice(ByVal value As Decimal) As Decimal
Throw New NotSupportedException()
End Function
    Friend Function UnitPriceFromDouble(ByVal value As Double) As Decimal
Throw New NotSupportedException()
End Function
    Friend Function FormatQuantity(ByVal value As Decimal) As Decimal
Throw New NotSupportedException()
End Function
    Public Function SplitAtFirstColon(ByVal text As String) As String()
Throw New NotSupportedException()
End Function
    Public Function FormatUnitPrice(ByVal value As Decimal) As Decimal
Throw New NotSupportedException()
End Function
    Friend Function TruncateText(ByVal text As String, ByVal maxLength As Integer) As Object
Throw New NotSupportedException()
End Function
    Friend Function ReadValue(ByVal record As IDataRecord, ByVal index As Integer) As Object
Throw New NotSupportedException()
End Function
    Friend Function CutAtSeparator(ByVal text As String, ByVal separator As String, ByVal dropSeparator As Boolean) As String
Throw New NotSupportedException()
End Function
End Module
' skeleton of SystemHelpers.vb
Module SystemHelpers
    Private _random As Random
    Friend Sub RequireNonEmpty(ByVal value As String, ByVal fieldName As String, ByRef errors As List(Of String))
Throw New NotSupportedException()
End Sub
    Friend Sub RequireNonNegative(ByVal value As Double, ByVal fieldName As String, ByRef errors As List(Of String))
Throw New NotSupportedException()
End Sub
    Friend Function DecodeUtf8(ByVal bytes As Byte()) As String
Throw New NotSupportedException()
End Function
    Friend Function DecodeWindows1252(ByVal bytes As Byte()) As String
Throw New NotSupportedException()
End Function
    Friend Function EncodeUtf8(ByVal value As String) As Byte()
Throw New NotSupportedException()
End Function
    Friend Sub EnsureDirectory(ByVal path As String)
Throw New NotSupportedException()
End Sub
    Friend Function BuildTimestampLabel() As String
Throw New NotSupportedException()
End Function
    Friend Function MapSuffixToLabel(ByVal number As Integer) As String
Throw New NotSupportedException()
End Function
    Friend Sub ReleaseComObject(ByRef comObject As Object)
Throw New NotSupportedException()
End Sub
    Friend Sub CollectGarbage()
Throw New NotSupportedException()
End Sub
    Friend Function ToStringOrEmpty(ByVal value As Object) As String
Throw New NotSupportedException()
End Function
    Public Function StripControlCharacters(ByVal s As String) As String
Throw New NotSupportedException()
End Function
    Friend Function TryStartService(ByVal serviceName As String) As Boolean
Throw New NotSupportedException()
End Function
    Friend Function IsServiceStopped(ByVal serviceName As String) As Boolean
Throw New NotSupportedException()
End Function
    Friend Sub StartService(ByVal serviceName As String)
Throw New NotSupportedException()
End Sub
    Private Function WaitForServiceStop(ByVal controller As ServiceController) As Object
Throw New NotSupportedException()
End Function
    Private Function lcppStatusNotStopped(ByVal controller As ServiceController) As Boolean
Throw New NotSupportedException()
End Function
    Private Function GetServiceController(ByVal serviceName As String) As ServiceController
Throw New NotSupportedException()
End Function
    Friend Function ReadRegistryValue(ByVal hive As RegistryHive, ByVal view As RegistryView, ByVal keyPath As String, ByVal valueName As String) As String
Throw New NotSupportedException()
End Function
    Friend Function RegistryKeyExists(ByVal hive As RegistryHive, ByVal view As RegistryView, ByVal keyPath As String) As Boolean
Throw New NotSupportedException()
End Function
    Friend Function NextRandom(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
Throw New NotSupportedException()
End Function
    Public Function TruncateDecimal(ByVal value As Decimal, ByVal digits As Integer) As Decimal
Throw New NotSupportedException()
End Function
    Friend Function FindPropertyInfo(ByVal target As Object, ByVal propertyName As String) As PropertyInfo
Throw New NotSupportedException()
End Function
    Partial Friend Class RecurringTimerBase : Implements IDisposable
        Protected _callback As Action
        Protected _intervalMs As Integer
        Protected _timerName As String
        Protected _elapsedTicks As Long
        Protected _timer As System.Threading.Timer
        Protected _state As Object
        Friend Sub New(ByVal callback As Action, ByVal timerName As String, ByVal intervalMs As Integer)
End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
Throw New NotSupportedException()
End Sub
End Class
    Friend Class DelayedTimerBase : Inherits RecurringTimerBase
        Protected _delayMs As Integer
        Friend Sub New(ByVal callback As Action, ByVal timerName As String, ByVal intervalMs As Integer, ByVal delayMs As Integer)
MyBase.New(callback, timerName, intervalMs)
End Sub
End Class
    Friend NotInheritable Class ConditionalTimer : Inherits DelayedTimerBase
        Private _action As Action
        Private _fallbackAction As Action
        Private _condition As Func(Of Boolean)
        Friend Sub New(ByVal timerName As String, ByVal intervalMs As Integer, ByVal delayMs As Integer, ByVal condition As Func(Of Boolean), ByVal action As Action, ByVal fallbackAction As Action)
MyBase.New(Nothing, timerName, intervalMs, delayMs)
End Sub
End Class
End Module
' skeleton of SageRecordReader.vb
Partial Module SageRecordReader
    Friend RecordBaseOffset As Integer
    Friend Function BuildSageAddress(_sageAddressType As AddressFunctions.SageAddressTypes, _data As Byte()) As AddressFunctions.SageAddress
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.2.vb
Partial Module SageRecordReader
    Friend Function BuildBankCode(_data As Byte(), _accountRef As String) As BankFunctions.BankCode
Throw New NotSupportedException()
End Function
    Friend Function BuildBankRemittance(_data As Byte()) As BankRemittanceData
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.3.vb
Partial Module SageRecordReader
    Friend Function ParseCategory(_data As Byte()) As CategoryFunctions.Category
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.4.vb
Partial Module SageRecordReader
    Friend Function BuildCharityFund(_data As Byte(), _fundId As Integer) As CharityFundFunctions.CharityFund
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.5.vb
Partial Module SageRecordReader
    Friend Function BuildChartOfAccounts(_data As Byte()) As ChartOfAccountsFunctions.ChartData
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.6.vb
Partial Module SageRecordReader
    Friend Function BuildCostCode(_data As Byte()) As CostCodeFunctions.CostCode
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.7.vb
Partial Module SageRecordReader
    Friend Function BuildCountry(_data As Byte()) As CountryFunctions.Country
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.8.vb
Partial Module SageRecordReader
    Friend Function BuildCurrency(_data As Byte()) As CurrencyFunctions.Currency
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.9.vb
Partial Module SageRecordReader
    Friend Function BuildCustomer(_data As Byte()) As CustomerFunctions.Customer
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.10.vb
Partial Module SageRecordReader
    Friend Function BuildDepartment(_data As Byte()) As DepartmentFunctions.DepartmentCode
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.11.vb
Partial Module SageRecordReader
    Friend Function BuildFinancialBudget(_data As Byte(), _nominalRefn As String) As FinancialBudgetFunctions.FinancialBudget
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.12.vb
Partial Module SageRecordReader
    Friend Function BuildGoodsReceivedNote(_reference As String, _data As Byte(), _addReference As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.13.vb
Partial Module SageRecordReader
    Friend Function BuildHeader(_accountRef As String, _data As Byte()) As HeaderData
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.14.vb
Partial Module SageRecordReader
    Friend Function BuildLineItem(_data As Byte(), _documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.15.vb
Partial Module SageRecordReader
    Friend Function BuildNominalCode(_data As Byte(), _accountRef As String, _pervasiveCollationSequence As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.16.vb
Partial Module SageRecordReader
    Friend Function BuildPrice(_data As Byte(), _reference As String) As Price
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.17.vb
Partial Module SageRecordReader
    Friend Function BuildPriceList(_data As Byte(), _reference As String) As PriceList
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.18.vb
Partial Module SageRecordReader
    Friend Function BuildProductCode(_data As Byte(), _stockCode As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.19.vb
Partial Module SageRecordReader
    Friend Function BuildProject(data As Byte()) As ProjectFunctions.Project
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.20.vb
Partial Module SageRecordReader
    Friend Function BuildProjectStatus(data As Byte()) As ProjectStatus
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.21.vb
Partial Module SageRecordReader
    Friend Function BuildProjectTransaction(_data As Byte()) As ProjectTransaction
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.22.vb
Partial Module SageRecordReader
    Friend Function BuildPurchaseOrder(_orderNumber As Integer, _data As Byte(), _createBasicRecordOnly As Boolean) As PurchaseOrderFunctions.PurchaseOrder
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.23.vb
Partial Module SageRecordReader
    Friend Function BuildSalesOrder(_orderNumber As Integer, _data As Byte(), _createBasicRecordOnly As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.24.vb
Partial Module SageRecordReader
    Friend Function BuildSalesInvoice(_invoiceNumber As Integer, _data As Byte(), _createBasicRecordOnly As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.25.vb
Partial Module SageRecordReader
    Friend Sub LoadSetupData()
Throw New NotSupportedException()
End Sub
End Module
' skeleton of SageRecordReader.26.vb
Partial Module SageRecordReader
    Friend Function BuildSplitData(_sdiRecord As Byte()) As SplitData
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.27.vb
Partial Module SageRecordReader
    Friend Function BuildSupplier(_data As Byte(), _accountRef As String) As SupplierFunctions.SupplierCode
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.28.vb
Partial Module SageRecordReader
    Friend Sub LoadTaxCodes()
Throw New NotSupportedException()
End Sub
End Module
' skeleton of SageRecordReader.29.vb
Partial Module SageRecordReader
    Friend Function BuildJournalLine(_data As Byte()) As SageTransaction
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.30.vb
Partial Module SageRecordReader
    Friend Function BuildTransactionSummary(_data As Byte()) As LedgerRecord
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.31.vb
Partial Module SageRecordReader
    Friend Function BuildContactRecord(_data As Byte()) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.32.vb
Partial Module SageRecordReader
    Friend Function BuildStockTransaction(_stockCode As String, _data As Byte()) As StockUpdateFunctions.StockTransaction
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordReader.33.vb
Partial Module SageRecordReader
    Friend Function ParseTrimmedText(_data As Byte()) As String
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordParser.vb
Friend Module SageRecordParser
    Friend Function ReadInvoice(ByVal invoiceNumber As Integer, ByVal data As Byte(), includeLineItems As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
    Friend Function ReadLineItem(data As Byte(), purchaseOrSales As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
    Friend Function ReadProductCode(ByVal data As Byte(), ByVal stockCode As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
    Friend Function ReadLedgerAccount(ByVal data As Byte()) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function ReadSalesOrder(orderNumber As Int32, ByVal data As Byte(), includeLineItems As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordParser2.vb
Friend Module SageRecordParser2
    Friend AccountBaseOffset As Integer
    Friend Function ParseSageAddress(ByVal c As SageAddressTypes, ByVal data() As Byte) As SageAddress
Throw New NotSupportedException()
End Function
    Friend Function ParseBankCode(ByVal data() As Byte, ByVal account_ref As String) As BankCode
Throw New NotSupportedException()
End Function
    Friend Function ParseBankRemittance(ByVal data() As Byte) As BankRemittanceData
Throw New NotSupportedException()
End Function
    Friend Function ParseCategory(ByVal data() As Byte) As Category
Throw New NotSupportedException()
End Function
    Friend Function ParseCharityFund(ByVal data() As Byte, ByVal fundId As Int32) As CharityFund
Throw New NotSupportedException()
End Function
    Friend Function ParseChartOfAccounts(ByVal data() As Byte) As ChartData
Throw New NotSupportedException()
End Function
    Friend Function ParseCostCode(ByVal data() As Byte) As CostCode
Throw New NotSupportedException()
End Function
    Friend Function ParseCountry(ByVal data() As Byte) As Country
Throw New NotSupportedException()
End Function
    Friend Function ParseCurrency(ByVal data() As Byte) As Currency
Throw New NotSupportedException()
End Function
    Friend Function ParseCustomer(ByVal data() As Byte) As Customer
Throw New NotSupportedException()
End Function
    Friend Function ParseDepartment(ByVal data() As Byte) As DepartmentCode
Throw New NotSupportedException()
End Function
    Friend Function ParseFinancialBudget(ByVal data() As Byte, ByVal nominalRefn As String) As FinancialBudget
Throw New NotSupportedException()
End Function
    Friend Function ParseGoodsReceivedNote(ByVal reference As String, ByVal data() As Byte, ByVal REBUILDING_TRAN_TABLE As Boolean) As GoodsReceivedNote
Throw New NotSupportedException()
End Function
    Friend Function ParseHeader(ByVal account_ref As String, ByVal data() As Byte) As HeaderData
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesInvoice(ByVal invoiceNo As Integer, ByVal data() As Byte, ByVal REBUILDING_TRAN_TABLE As Boolean) As Invoice
Throw New NotSupportedException()
End Function
    Friend Function ParseLineItem(ByVal data() As Byte, ByVal documentType As SageDocumentType) As LineItem
Throw New NotSupportedException()
End Function
    Friend Function ParseNominalCode(ByVal data() As Byte, ByVal account_ref As String, ByVal loadBank As ZenneRo.Constants.ConnectionMode) As NominalCode
Throw New NotSupportedException()
End Function
    Friend Function ParsePrice(ByVal data() As Byte, ByVal reference As String) As Price
Throw New NotSupportedException()
End Function
    Friend Function ParsePriceList(ByVal data() As Byte, ByVal reference As String) As PriceList
Throw New NotSupportedException()
End Function
    Friend Function ParseProduct(ByVal data() As Byte, ByVal stockCode As String) As ProductCode
Throw New NotSupportedException()
End Function
    Friend Function ParseProject(ByVal data() As Byte) As Project
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectStatus(ByVal data() As Byte) As ProjectStatus
Throw New NotSupportedException()
End Function
    Friend Function ParseJournalLine(ByVal data() As Byte) As SageTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectTransaction(ByVal data() As Byte) As ProjectTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParsePurchaseOrder(ByVal orderNo As Integer, ByVal data() As Byte, ByVal REBUILDING_TRAN_TABLE As Boolean) As PurchaseOrder
Throw New NotSupportedException()
End Function
    Friend Function ParseLedgerEntry(ByVal data() As Byte) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesOrder(ByVal orderNo As Integer, ByVal data() As Byte, ByVal REBUILDING_TRAN_TABLE As Boolean) As SalesOrder
Throw New NotSupportedException()
End Function
    Friend Sub LoadSetupData()
Throw New NotSupportedException()
End Sub
    Friend Function ParseSplit(ByVal data() As Byte) As SplitData
Throw New NotSupportedException()
End Function
    Friend Function ParseTransactionRecord(ByVal data() As Byte) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseTrimmedText(ByVal data() As Byte) As String
Throw New NotSupportedException()
End Function
    Friend Function ParseStockTransaction(ByVal stockcode As String, ByVal data() As Byte) As StockTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseSupplier(ByVal data() As Byte, ByVal account_ref As String) As SupplierCode
Throw New NotSupportedException()
End Function
    Friend Sub LoadTaxCodes()
Throw New NotSupportedException()
End Sub
    Friend Function ParseGenericRecord(ByVal data As Object) As RecordHelpers.GenericRecord
Throw New NotSupportedException()
End Function
End Module
' skeleton of SageRecordParser3.vb
Friend Module SageRecordParser3
    Friend Function ParseSageAddress(addressType As AddressFunctions.SageAddressTypes, ByVal buffer() As Byte) As AddressFunctions.SageAddress
Throw New NotSupportedException()
End Function
    Friend Function ParseBankCode(ByVal buffer() As Byte, ByVal code As String) As BankFunctions.BankCode
Throw New NotSupportedException()
End Function
    Friend Function ParseCategory(ByVal buffer() As Byte) As CategoryFunctions.Category
Throw New NotSupportedException()
End Function
    Friend Function ParseCharityFund(ByVal buffer() As Byte, ByVal fundId As Integer) As CharityFundFunctions.CharityFund
Throw New NotSupportedException()
End Function
    Friend Function ParseChartOfAccounts(ByVal buffer() As Byte) As ChartOfAccountsFunctions.ChartData
Throw New NotSupportedException()
End Function
    Friend Function ParseCostCode(ByVal buffer() As Byte) As CostCodeFunctions.CostCode
Throw New NotSupportedException()
End Function
    Friend Function ParseCountry(ByVal buffer() As Byte) As CountryFunctions.Country
Throw New NotSupportedException()
End Function
    Friend Function ParseCurrency(ByVal buffer() As Byte) As CurrencyFunctions.Currency
Throw New NotSupportedException()
End Function
    Friend Function ParseCustomer(ByVal buffer() As Byte) As CustomerFunctions.Customer
Throw New NotSupportedException()
End Function
    Friend Function ParseDepartment(ByVal buffer() As Byte) As DepartmentFunctions.DepartmentCode
Throw New NotSupportedException()
End Function
    Friend Function ParseFinancialBudget(ByVal buffer() As Byte, ByVal nomCode As String) As FinancialBudgetFunctions.FinancialBudget
Throw New NotSupportedException()
End Function
    Friend Function ParseGoodsReceivedNote(ByVal reference As String, ByVal buffer() As Byte, ByVal fullLoad As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
Throw New NotSupportedException()
End Function
    Friend Function ParseHeader(ByVal reference As String, ByVal buffer() As Byte) As HeaderData
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesInvoice(ByVal invoiceNumberInt As Integer, ByVal buffer() As Byte, ByVal forInvoiceLoad As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
    Friend Function ParseLineItem(dataBuffer() As Byte, documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
    Friend Function ParseNominalCode(ByVal buffer() As Byte, ByVal nominalCode As String, opt As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
Throw New NotSupportedException()
End Function
    Friend Function ParsePrice(dataBuffer() As Byte, reference As String) As Price
Throw New NotSupportedException()
End Function
    Friend Function ParsePriceList(dataBuffer() As Byte, reference As String) As PriceList
Throw New NotSupportedException()
End Function
    Friend Function ParseProduct(ByVal buffer() As Byte, ByVal code As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
    Friend Function ParseProject(ByVal buffer() As Byte) As ProjectFunctions.Project
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectStatus(ByVal buffer() As Byte) As ProjectStatus
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectRecord(ByVal buffer() As Byte) As SageTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectTransaction(ByVal buffer() As Byte) As ProjectTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParsePurchaseOrder(ByVal orderNumber As Integer, ByVal buffer() As Byte, forOrderLoad As Boolean) As PurchaseOrderFunctions.PurchaseOrder
Throw New NotSupportedException()
End Function
    Friend Function ParseContact(ByVal buffer() As Byte) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesOrder(ByVal orderNumber As Integer, ByVal buffer() As Byte, forOrderLoad As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
    Friend Sub LoadSetupData()
Throw New NotSupportedException()
End Sub
    Friend Function ParseSplitData(splitBuffer() As Byte) As SplitData
Throw New NotSupportedException()
End Function
    Friend Function ParseTransactionSummary(ByVal buffer() As Byte) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseReference(ByVal buffer() As Byte) As String
Throw New NotSupportedException()
End Function
    Friend Function ParseStockTransaction(ByVal stockCode As String, ByVal buffer() As Byte) As StockUpdateFunctions.StockTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseSupplier(ByVal buffer() As Byte, ByVal code As String) As SupplierFunctions.SupplierCode
Throw New NotSupportedException()
End Function
    Friend Sub LoadTaxCodes()
Throw New NotSupportedException()
End Sub
End Module
' skeleton of SageRecordParser4.vb
Module SageRecordParser4
    Friend Function ParseSageAddress(addressType As AddressFunctions.SageAddressTypes, data As Byte()) As AddressFunctions.SageAddress
Throw New NotSupportedException()
End Function
    Friend Function ParseBankCode(data() As Byte, ACCOUNT_REF As String) As BankFunctions.BankCode
Throw New NotSupportedException()
End Function
    Friend Function ParseBankRemittance(data As Byte()) As BankRemittanceData
Throw New NotSupportedException()
End Function
    Friend Function ParseCategory(data As Byte()) As CategoryFunctions.Category
Throw New NotSupportedException()
End Function
    Friend Function ParseCharityFund(data As Byte(), FUNDID As Integer) As CharityFundFunctions.CharityFund
Throw New NotSupportedException()
End Function
    Friend Function ParseChartOfAccounts(data As Byte()) As ChartOfAccountsFunctions.ChartData
Throw New NotSupportedException()
End Function
    Friend Function ParseCostCode(data() As Byte) As CostCodeFunctions.CostCode
Throw New NotSupportedException()
End Function
    Friend Function ParseCountry(data As Byte()) As CountryFunctions.Country
Throw New NotSupportedException()
End Function
    Friend Function ParseCurrency(data As Byte()) As CurrencyFunctions.Currency
Throw New NotSupportedException()
End Function
    Friend Function ParseCustomer(data As Byte()) As CustomerFunctions.Customer
Throw New NotSupportedException()
End Function
    Friend Function ParseDepartment(data As Byte()) As DepartmentFunctions.DepartmentCode
Throw New NotSupportedException()
End Function
    Friend Function ParseFinancialBudget(data As Byte(), NominalRefn As String) As FinancialBudgetFunctions.FinancialBudget
Throw New NotSupportedException()
End Function
    Friend Function ParseGoodsReceivedNote(REFERENCE As String, data() As Byte, isPlant As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
Throw New NotSupportedException()
End Function
    Friend Function ParseHeaderData(ACCOUNT_REF As String, data() As Byte) As HeaderData
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesInvoice(INVOICE_NUMBER As Integer, data() As Byte, dataOnly As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
    Friend Function ParseLineItem(data As Byte(), documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
    Friend Function ParseNominalCode(data() As Byte, ACCOUNT_REF As String, delegator As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
Throw New NotSupportedException()
End Function
    Friend Function ParsePrice(data As Byte(), reference As String) As Price
Throw New NotSupportedException()
End Function
    Friend Function ParsePriceList(data As Byte(), reference As String) As PriceList
Throw New NotSupportedException()
End Function
    Friend Function ParseProductCode(data As Byte(), STOCK_CODE As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
    Friend Function ParseProject(data As Byte()) As ProjectFunctions.Project
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectStatus(data As Byte()) As ProjectStatus
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectRecord(data As Byte()) As SageTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectTransaction(data As Byte()) As ProjectTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParsePurchaseOrder(ORDER_NUMBER As Integer, data() As Byte, dataOnly As Boolean) As PurchaseOrderFunctions.PurchaseOrder
Throw New NotSupportedException()
End Function
    Friend Function ParseLedgerRecord(data As Byte()) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesOrder(ORDER_NUMBER As Integer, data() As Byte, dataOnly As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
    Friend Sub LoadSetupData()
Throw New NotSupportedException()
End Sub
    Friend Function ParseSplitData(data() As Byte) As SplitData
Throw New NotSupportedException()
End Function
    Friend Function ParseTransactionRecord(data As Byte()) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseTrimmedText(data As Byte()) As String
Throw New NotSupportedException()
End Function
    Friend Function ParseStockTransaction(STOCK_CODE As String, data() As Byte) As StockUpdateFunctions.StockTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseSupplierCode(data As Byte(), ACCOUNT_REF As String) As SupplierFunctions.SupplierCode
Throw New NotSupportedException()
End Function
    Friend Sub LoadTaxCodes()
Throw New NotSupportedException()
End Sub
End Module
' skeleton of SageRecordMapper.vb
Friend Module SageRecordMapper
    Friend BalanceOffset As Integer
    Friend Function MapSageAddress(addressType As AddressFunctions.SageAddressTypes, fileRecord As Byte()) As AddressFunctions.SageAddress
Throw New NotSupportedException()
End Function
    Friend Function MapBankCode(fileRecord As Byte(), accountRef As String) As BankFunctions.BankCode
Throw New NotSupportedException()
End Function
    Friend Function MapBankRemittance(fileRecord As Byte()) As BankRemittanceData
Throw New NotSupportedException()
End Function
    Friend Function MapCategory(fileRecord As Byte()) As CategoryFunctions.Category
Throw New NotSupportedException()
End Function
    Friend Function MapCharityFund(fileRecord As Byte(), fundId As Integer) As CharityFundFunctions.CharityFund
Throw New NotSupportedException()
End Function
    Friend Function MapChartOfAccounts(fileRecord As Byte()) As ChartOfAccountsFunctions.ChartData
Throw New NotSupportedException()
End Function
    Friend Function MapCostCode(fileRecord As Byte()) As CostCodeFunctions.CostCode
Throw New NotSupportedException()
End Function
    Friend Function MapCountry(fileRecord As Byte()) As CountryFunctions.Country
Throw New NotSupportedException()
End Function
    Friend Function MapCurrency(fileRecord As Byte()) As CurrencyFunctions.Currency
Throw New NotSupportedException()
End Function
    Friend Function MapCustomer(fileRecord As Byte()) As CustomerFunctions.Customer
Throw New NotSupportedException()
End Function
    Friend Function MapDepartment(fileRecord As Byte()) As DepartmentFunctions.DepartmentCode
Throw New NotSupportedException()
End Function
    Friend Function MapFinancialBudget(fileRecord As Byte(), nominalRef As String) As FinancialBudgetFunctions.FinancialBudget
Throw New NotSupportedException()
End Function
    Friend Function MapGoodsReceivedNote(reference As String, fileRecord As Byte(), headerOnly As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
Throw New NotSupportedException()
End Function
    Friend Function MapHeader(accountRef As String, fileRecord As Byte()) As HeaderData
Throw New NotSupportedException()
End Function
    Friend Function MapSalesInvoice(invoiceNumber As Integer, fileRecord As Byte(), headerOnly As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
    Friend Function MapLineItem(fileRecord As Byte(), documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
    Friend Function MapNominalCode(fileRecord As Byte(), accountRef As String, connectionMode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
Throw New NotSupportedException()
End Function
    Friend Function MapPrice(fileRecord As Byte(), reference As String) As Price
Throw New NotSupportedException()
End Function
    Friend Function MapPriceList(fileRecord As Byte(), reference As String) As PriceList
Throw New NotSupportedException()
End Function
    Friend Function MapProduct(fileRecord As Byte(), stockCode As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
    Friend Function MapProject(fileRecord As Byte()) As ProjectFunctions.Project
Throw New NotSupportedException()
End Function
    Friend Function MapProjectStatus(fileRecord As Byte()) As ProjectStatus
Throw New NotSupportedException()
End Function
    Friend Function MapTimeEntry(fileRecord As Byte()) As SageTransaction
Throw New NotSupportedException()
End Function
    Friend Function MapProjectTransaction(fileRecord As Byte()) As ProjectTransaction
Throw New NotSupportedException()
End Function
    Friend Function MapPurchaseOrder(orderNumber As Integer, fileRecord As Byte(), headerOnly As Boolean) As PurchaseOrderFunctions.PurchaseOrder
Throw New NotSupportedException()
End Function
    Friend Function MapCompanyRecord(fileRecord As Byte()) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function MapSalesOrder(orderNumber As Integer, fileRecord As Byte(), headerOnly As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
    Friend Sub ImportSetupData()
Throw New NotSupportedException()
End Sub
    Friend Function MapSplitData(fileRecord As Byte()) As SplitData
Throw New NotSupportedException()
End Function
    Friend Function MapTransactionRecord(fileRecord As Byte()) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Function ReadTrimmedText(fileRecord As Byte()) As String
Throw New NotSupportedException()
End Function
    Friend Function MapStockTransaction(stockCode As String, fileRecord As Byte()) As StockUpdateFunctions.StockTransaction
Throw New NotSupportedException()
End Function
    Friend Function MapSupplier(fileRecord As Byte(), accountRef As String) As SupplierFunctions.SupplierCode
Throw New NotSupportedException()
End Function
    Friend Sub ImportTaxCodes()
Throw New NotSupportedException()
End Sub
End Module
' skeleton of SageRecordMapper2.vb
Module SageRecordMapper2
    Friend RecordOffset As Integer
    Friend Function ParseSageAddress(addressType As AddressFunctions.SageAddressTypes, data As Byte()) As AddressFunctions.SageAddress
Throw New NotSupportedException()
End Function
    Friend Function ParseBankCode(data As Byte(), reference As String) As BankFunctions.BankCode
Throw New NotSupportedException()
End Function
    Friend Function ParseRemittanceData(data As Byte()) As BankRemittanceData
Throw New NotSupportedException()
End Function
    Friend Function ParseCategory(data As Byte()) As CategoryFunctions.Category
Throw New NotSupportedException()
End Function
    Friend Function ParseCharityFund(data As Byte(), fundId As Integer) As CharityFundFunctions.CharityFund
Throw New NotSupportedException()
End Function
    Friend Function ParseChartOfAccounts(data As Byte()) As ChartOfAccountsFunctions.ChartData
Throw New NotSupportedException()
End Function
    Friend Function ParseCostCode(data As Byte()) As CostCodeFunctions.CostCode
Throw New NotSupportedException()
End Function
    Friend Function ParseCountry(data As Byte()) As CountryFunctions.Country
Throw New NotSupportedException()
End Function
    Friend Function ParseCurrency(data As Byte()) As CurrencyFunctions.Currency
Throw New NotSupportedException()
End Function
    Friend Function ParseCustomer(data As Byte()) As CustomerFunctions.Customer
Throw New NotSupportedException()
End Function
    Friend Function ParseDepartment(data As Byte()) As DepartmentFunctions.DepartmentCode
Throw New NotSupportedException()
End Function
    Friend Function ParseFinancialBudget(data As Byte(), nominalReference As String) As FinancialBudgetFunctions.FinancialBudget
Throw New NotSupportedException()
End Function
    Friend Function ParseGoodsReceivedNote(reference As String, data As Byte(), skipLineItems As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
Throw New NotSupportedException()
End Function
    Friend Function ParseHeaderData(accountRef As String, data As Byte()) As HeaderData
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesInvoice(invoiceNumber As Integer, data As Byte(), skipLineItems As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
    Friend Function ParseLineItem(data As Byte(), documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
    Friend Function ParseNominalCode(data As Byte(), reference As String, connectionMode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
Throw New NotSupportedException()
End Function
    Friend Function ParsePrice(data As Byte(), reference As String) As Price
Throw New NotSupportedException()
End Function
    Friend Function ParsePriceList(data As Byte(), reference As String) As PriceList
Throw New NotSupportedException()
End Function
    Friend Function ParseProduct(data As Byte(), stockCode As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
    Friend Function ParseProject(data As Byte()) As ProjectFunctions.Project
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectStatus(data As Byte()) As ProjectStatus
Throw New NotSupportedException()
End Function
    Friend Function ParseResourceEntry(data As Byte()) As SageTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectTransaction(data As Byte()) As ProjectTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParsePurchaseOrder(orderNumber As Integer, data As Byte(), skipLineItems As Boolean) As PurchaseOrderFunctions.PurchaseOrder
Throw New NotSupportedException()
End Function
    Friend Function ParseAccount(data As Byte()) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesOrder(orderNumber As Integer, data As Byte(), skipLineItems As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
    Friend Sub LoadSetupData()
Throw New NotSupportedException()
End Sub
    Friend Function ParseSplitData(data As Byte()) As SplitData
Throw New NotSupportedException()
End Function
    Friend Function ParseLegacyRecord(data As Byte()) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseTrimmedText(data As Byte()) As String
Throw New NotSupportedException()
End Function
    Friend Function ParseStockTransaction(stockCode As String, data As Byte()) As StockUpdateFunctions.StockTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseSupplier(data As Byte(), reference As String) As SupplierFunctions.SupplierCode
Throw New NotSupportedException()
End Function
    Friend Sub LoadTaxCodes()
Throw New NotSupportedException()
End Sub
End Module
' skeleton of RecordParsers.vb
Friend Module RecordParsers
    Friend Function ParseSageAddress(addressType As AddressFunctions.SageAddressTypes, data As Byte()) As AddressFunctions.SageAddress
Throw New NotSupportedException()
End Function
    Friend Function ParseBankCode(data As Byte(), accountRef As String) As BankFunctions.BankCode
Throw New NotSupportedException()
End Function
    Friend Function ParseBankRemittance(data As Byte()) As BankRemittanceData
Throw New NotSupportedException()
End Function
    Friend Function ParseCategory(data As Byte()) As CategoryFunctions.Category
Throw New NotSupportedException()
End Function
    Friend Function ParseCharityFund(data As Byte(), fundId As Integer) As CharityFundFunctions.CharityFund
Throw New NotSupportedException()
End Function
    Friend Function ParseChartOfAccounts(data As Byte()) As ChartOfAccountsFunctions.ChartData
Throw New NotSupportedException()
End Function
    Friend Function ParseCostCode(data As Byte()) As CostCodeFunctions.CostCode
Throw New NotSupportedException()
End Function
    Friend Function ParseCountry(data As Byte()) As CountryFunctions.Country
Throw New NotSupportedException()
End Function
    Friend Function ParseCurrency(data As Byte()) As CurrencyFunctions.Currency
Throw New NotSupportedException()
End Function
    Friend Function ParseCustomer(data As Byte()) As CustomerFunctions.Customer
Throw New NotSupportedException()
End Function
    Friend Function ParseDepartment(data As Byte()) As DepartmentFunctions.DepartmentCode
Throw New NotSupportedException()
End Function
    Friend Function ParseFinancialBudget(data As Byte(), nominalRef As String) As FinancialBudgetFunctions.FinancialBudget
Throw New NotSupportedException()
End Function
    Friend Function ParseGoodsReceivedNote(reference As String, data As Byte(), headerOnly As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
Throw New NotSupportedException()
End Function
    Friend Function ParseHeaderData(accountRef As String, data As Byte()) As HeaderData
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesInvoice(invoiceNumber As Integer, data As Byte(), headerOnly As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
    Friend Function ParseLineItem(data As Byte(), documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
    Friend Function ParseNominalCode(data As Byte(), accountRef As String, connectionMode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
Throw New NotSupportedException()
End Function
    Friend Function ParsePrice(data As Byte(), reference As String) As Price
Throw New NotSupportedException()
End Function
    Friend Function ParsePriceList(data As Byte(), reference As String) As PriceList
Throw New NotSupportedException()
End Function
    Friend Function ParseProductCode(data As Byte(), stockCode As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
    Friend Function ParseProject(data As Byte()) As ProjectFunctions.Project
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectStatus(data As Byte()) As ProjectStatus
Throw New NotSupportedException()
End Function
    Friend Function ParseDirectoryRecord(data As Byte()) As SageTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectTransaction(data As Byte()) As ProjectTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParsePurchaseOrder(orderNumber As Integer, data As Byte(), headerOnly As Boolean) As PurchaseOrderFunctions.PurchaseOrder
Throw New NotSupportedException()
End Function
    Friend Function ParseContact(data As Byte()) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesOrder(orderNumber As Integer, data As Byte(), headerOnly As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
    Friend Sub LoadSetupData()
Throw New NotSupportedException()
End Sub
    Friend Function ParseSplitData(data As Byte()) As SplitData
Throw New NotSupportedException()
End Function
    Friend Function ParseTransactionRecord(data As Byte()) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseTrimmedText(data As Byte()) As String
Throw New NotSupportedException()
End Function
    Friend Function ParseStockTransaction(stockCode As String, data As Byte()) As StockUpdateFunctions.StockTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseSupplierCode(data As Byte(), accountRef As String) As SupplierFunctions.SupplierCode
Throw New NotSupportedException()
End Function
    Friend Sub LoadTaxCodes()
Throw New NotSupportedException()
End Sub
End Module
' skeleton of RecordParser.vb
Module RecordParser
    Friend Function ParseSageAddress(addressType As AddressFunctions.SageAddressTypes, data As Byte()) As AddressFunctions.SageAddress
Throw New NotSupportedException()
End Function
    Friend Function ParseBankCode(data As Byte(), accountRef As String) As BankFunctions.BankCode
Throw New NotSupportedException()
End Function
    Friend Function ParseBankRemittance(data As Byte()) As BankRemittanceData
Throw New NotSupportedException()
End Function
    Friend Function ParseCategory(data As Byte()) As CategoryFunctions.Category
Throw New NotSupportedException()
End Function
    Friend Function ParseCharityFund(data As Byte(), fundId As Integer) As CharityFundFunctions.CharityFund
Throw New NotSupportedException()
End Function
    Friend Function ParseChartOfAccounts(data As Byte()) As ChartOfAccountsFunctions.ChartData
Throw New NotSupportedException()
End Function
    Friend Function ParseCostCode(data As Byte()) As CostCodeFunctions.CostCode
Throw New NotSupportedException()
End Function
    Friend Function ParseCountry(data() As Byte) As CountryFunctions.Country
Throw New NotSupportedException()
End Function
    Friend Function ParseCurrency(data As Byte()) As CurrencyFunctions.Currency
Throw New NotSupportedException()
End Function
    Friend Function ParseCustomer(data As Byte()) As CustomerFunctions.Customer
Throw New NotSupportedException()
End Function
    Friend Function ParseDepartment(data As Byte()) As DepartmentFunctions.DepartmentCode
Throw New NotSupportedException()
End Function
    Friend Function ParseFinancialBudget(data As Byte(), cReference As String) As FinancialBudgetFunctions.FinancialBudget
Throw New NotSupportedException()
End Function
    Friend Function ParseGoodsReceivedNote(cReference As String, data As Byte(), setReference As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
Throw New NotSupportedException()
End Function
    Friend Function ParseHeaderData(accountRef As String, data As Byte()) As HeaderData
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesInvoice(invoiceNo As Integer, data As Byte(), setLineItems As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
    Friend Function ParseLineItem(data As Byte(), documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
    Friend Function ParseNominalCode(data() As Byte, accountRef As String, coAddressMode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
Throw New NotSupportedException()
End Function
    Friend Function ParsePrice(data As Byte(), reference As String) As Price
Throw New NotSupportedException()
End Function
    Friend Function ParsePriceList(data As Byte(), reference As String) As PriceList
Throw New NotSupportedException()
End Function
    Friend Function ParseProductCode(data() As Byte, stockCode As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
    Friend Function ParseProject(data As Byte()) As ProjectFunctions.Project
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectStatus(data As Byte()) As ProjectStatus
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectRecord(data As Byte()) As SageTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectTransaction(data As Byte()) As ProjectTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParsePurchaseOrder(documentNo As Integer, data As Byte(), setLineItems As Boolean) As PurchaseOrderFunctions.PurchaseOrder
Throw New NotSupportedException()
End Function
    Friend Function ParseContact(data As Byte()) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesOrder(documentNo As Integer, data As Byte(), setLineItems As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
    Friend Sub LoadSetupData()
Throw New NotSupportedException()
End Sub
    Friend Function ParseSplitData(data As Byte()) As SplitData
Throw New NotSupportedException()
End Function
    Friend Function ParseTransactionRecord(data As Byte()) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseReference(data As Byte()) As String
Throw New NotSupportedException()
End Function
    Friend Function ParseStockTransaction(cStockCode As String, data() As Byte) As StockUpdateFunctions.StockTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseSupplier(data() As Byte, accountRef As String) As SupplierFunctions.SupplierCode
Throw New NotSupportedException()
End Function
    Friend Sub LoadTaxCodes()
Throw New NotSupportedException()
End Sub
End Module
' skeleton of RecordParser2.vb
Module RecordParser2
    Friend CustomerBalanceOffset As Integer
    Friend Function ParseSageAddress(ByVal sageAddressType As AddressFunctions.SageAddressTypes, ByVal data As Byte()) As AddressFunctions.SageAddress
Throw New NotSupportedException()
End Function
    Friend Function ParseBankCode(ByVal data As Byte(), ByVal accountRef As String) As BankFunctions.BankCode
Throw New NotSupportedException()
End Function
    Friend Function ParseBankRemittance(ByVal data As Byte()) As BankRemittanceData
Throw New NotSupportedException()
End Function
    Friend Function ParseCategory(ByVal data As Byte()) As CategoryFunctions.Category
Throw New NotSupportedException()
End Function
    Friend Function ParseCharityFund(ByVal data As Byte(), ByVal fundId As Integer) As CharityFundFunctions.CharityFund
Throw New NotSupportedException()
End Function
    Friend Function ParseChartOfAccounts(ByVal data As Byte()) As ChartOfAccountsFunctions.ChartData
Throw New NotSupportedException()
End Function
    Friend Function ParseCostCode(ByVal data As Byte()) As CostCodeFunctions.CostCode
Throw New NotSupportedException()
End Function
    Friend Function ParseCountry(ByVal data As Byte()) As CountryFunctions.Country
Throw New NotSupportedException()
End Function
    Friend Function ParseCurrency(ByVal data As Byte()) As CurrencyFunctions.Currency
Throw New NotSupportedException()
End Function
    Friend Function ParseCustomer(ByVal data As Byte()) As CustomerFunctions.Customer
Throw New NotSupportedException()
End Function
    Friend Function ParseDepartment(ByVal data As Byte()) As DepartmentFunctions.DepartmentCode
Throw New NotSupportedException()
End Function
    Friend Function ParseFinancialBudget(ByVal data As Byte(), ByVal nominalRef As String) As FinancialBudgetFunctions.FinancialBudget
Throw New NotSupportedException()
End Function
    Friend Function ParseGoodsReceivedNote(ByVal reference As String, ByVal data As Byte(), ByVal headerOnly As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
Throw New NotSupportedException()
End Function
    Friend Function ParseHeaderData(ByVal accountRef As String, ByVal data As Byte()) As HeaderData
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesInvoice(ByVal invoiceNumber As Integer, ByVal data As Byte(), ByVal headerOnly As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
    Friend Function ParseLineItem(ByVal data As Byte(), ByVal documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
    Friend Function ParseNominalCode(ByVal data As Byte(), ByVal accountRef As String, ByVal mode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
Throw New NotSupportedException()
End Function
    Friend Function ParsePrice(ByVal data As Byte(), ByVal reference As String) As Price
Throw New NotSupportedException()
End Function
    Friend Function ParsePriceList(ByVal data As Byte(), ByVal reference As String) As PriceList
Throw New NotSupportedException()
End Function
    Friend Function ParseProduct(ByVal data As Byte(), ByVal stockCode As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
    Friend Function ParseProject(ByVal data As Byte()) As ProjectFunctions.Project
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectStatus(ByVal data As Byte()) As ProjectStatus
Throw New NotSupportedException()
End Function
    Friend Function ParseTransaction(ByVal data As Byte()) As SageTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseProjectTransaction(ByVal data As Byte()) As ProjectTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParsePurchaseOrder(ByVal orderNumber As Integer, ByVal data As Byte(), ByVal headerOnly As Boolean) As PurchaseOrderFunctions.PurchaseOrder
Throw New NotSupportedException()
End Function
    Friend Function ParseContactRecord(ByVal data As Byte()) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseSalesOrder(ByVal orderNumber As Integer, ByVal data As Byte(), ByVal headerOnly As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
    Friend Sub LoadSetupData()
Throw New NotSupportedException()
End Sub
    Friend Function ParseSplitData(ByVal data As Byte()) As SplitData
Throw New NotSupportedException()
End Function
    Friend Function ParseJournalRecord(ByVal data As Byte()) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Function ParseTrimmedText(ByVal data As Byte()) As String
Throw New NotSupportedException()
End Function
    Friend Function ParseStockTransaction(ByVal stockCode As String, ByVal data As Byte()) As StockUpdateFunctions.StockTransaction
Throw New NotSupportedException()
End Function
    Friend Function ParseSupplier(ByVal data As Byte(), ByVal accountRef As String) As SupplierFunctions.SupplierCode
Throw New NotSupportedException()
End Function
    Friend Sub LoadTaxCodes()
Throw New NotSupportedException()
End Sub
End Module
' skeleton of RecordMapper.vb
Friend Module RecordMapper
    Friend BaseOffset As Integer
    Friend Function ReadAddress(ByVal sageAddressType As AddressFunctions.SageAddressTypes, ByVal buf As Byte()) As AddressFunctions.SageAddress
Throw New NotSupportedException()
End Function
    Friend Function ReadBankCode(ByVal buf As [Byte](), ByVal accountRef As String) As BankFunctions.BankCode
Throw New NotSupportedException()
End Function
    Friend Function ReadBankRemittance(ByVal buf As Byte()) As BankRemittanceData
Throw New NotSupportedException()
End Function
    Friend Function ReadCategory(ByVal buf As [Byte]()) As CategoryFunctions.Category
Throw New NotSupportedException()
End Function
    Friend Function ReadCharityFund(ByVal buf As Byte(), ByVal fundId As Integer) As CharityFundFunctions.CharityFund
Throw New NotSupportedException()
End Function
    Friend Function ReadChartOfAccounts(ByVal buf As Byte()) As ChartOfAccountsFunctions.ChartData
Throw New NotSupportedException()
End Function
    Friend Function ReadCostCode(ByVal buf As [Byte]()) As CostCodeFunctions.CostCode
Throw New NotSupportedException()
End Function
    Friend Function ReadCountry(ByVal buf As [Byte]()) As CountryFunctions.Country
Throw New NotSupportedException()
End Function
    Friend Function ReadCurrency(ByVal buf As [Byte]()) As CurrencyFunctions.Currency
Throw New NotSupportedException()
End Function
    Friend Function ReadCustomer(ByVal buf As [Byte]()) As CustomerFunctions.Customer
Throw New NotSupportedException()
End Function
    Friend Function ReadDepartment(ByVal buf As Byte()) As DepartmentFunctions.DepartmentCode
Throw New NotSupportedException()
End Function
    Friend Function ReadFinancialBudget(ByVal buf As Byte(), ByVal nominalRef As String) As FinancialBudgetFunctions.FinancialBudget
Throw New NotSupportedException()
End Function
    Friend Function ReadGoodsReceivedNote(ByVal reference As String, ByVal buf As Byte(), ByVal headerOnly As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
Throw New NotSupportedException()
End Function
    Friend Function ReadHeader(ByVal accountRef As String, ByVal buf As Byte()) As HeaderData
Throw New NotSupportedException()
End Function
    Friend Function ReadSalesInvoice(ByVal invoiceNumber As Integer, ByVal buf As [Byte](), ByVal skipLineItems As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
    Friend Function ReadLineItem(ByVal buf As Byte(), ByVal documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
    Friend Function ReadNominal(ByVal buf As Byte(), ByVal accountRef As String, ByVal connectionMode As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode
Throw New NotSupportedException()
End Function
    Friend Function ReadPrice(ByVal buf As Byte(), ByVal reference As String) As Price
Throw New NotSupportedException()
End Function
    Friend Function ReadPriceList(ByVal buf As Byte(), ByVal reference As String) As PriceList
Throw New NotSupportedException()
End Function
    Friend Function ReadProduct(ByVal buf As [Byte](), ByVal stockCode As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
    Friend Function ReadProject(ByVal buf As Byte()) As ProjectFunctions.Project
Throw New NotSupportedException()
End Function
    Friend Function ReadProjectStatus(ByVal buf As Byte()) As ProjectStatus
Throw New NotSupportedException()
End Function
    Friend Function ReadTimeEntry(ByVal buf As Byte()) As SageTransaction
Throw New NotSupportedException()
End Function
    Friend Function ReadProjectTransaction(ByVal buf As Byte()) As ProjectTransaction
Throw New NotSupportedException()
End Function
    Friend Function ReadPurchaseOrder(ByVal orderNumber As Int32, ByVal buf As Byte(), ByVal skipLineItems As Boolean) As PurchaseOrderFunctions.PurchaseOrder
Throw New NotSupportedException()
End Function
    Friend Function ReadContact(ByVal buf As [Byte]()) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function ReadSalesOrder(ByVal orderNumber As Int32, ByVal buf As Byte(), ByVal skipLineItems As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
    Friend Sub LoadSetupData()
Throw New NotSupportedException()
End Sub
    Friend Function ReadSplit(ByVal buf As Byte()) As SplitData
Throw New NotSupportedException()
End Function
    Friend Function ReadHistory(ByVal buf As Byte()) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Function ReadText(ByVal buf As [Byte]()) As String
Throw New NotSupportedException()
End Function
    Friend Function ReadStockTransaction(ByVal stockCode As String, ByVal buf As [Byte]()) As StockUpdateFunctions.StockTransaction
Throw New NotSupportedException()
End Function
    Friend Function ReadSupplier(ByVal buf As [Byte](), ByVal accountRef As String) As SupplierFunctions.SupplierCode
Throw New NotSupportedException()
End Function
    Friend Sub LoadTaxCodes()
Throw New NotSupportedException()
End Sub
End Module
' skeleton of RecordLoader.vb
Friend Module RecordLoader
    Friend BaseOffset As Integer
    Friend Function LoadSageAddress(addressType As AddressFunctions.SageAddressTypes, data() As Byte) As AddressFunctions.SageAddress
Throw New NotSupportedException()
End Function
    Friend Function LoadBankCode(data() As Byte, ByVal accountRef As String) As BankFunctions.BankCode
Throw New NotSupportedException()
End Function
    Friend Function LoadBankRemittance(data() As Byte) As BankRemittanceData
Throw New NotSupportedException()
End Function
    Friend Function LoadCategory(data() As Byte) As CategoryFunctions.Category
Throw New NotSupportedException()
End Function
    Friend Function LoadCharityFund(data() As Byte, ByVal fundId As Integer) As CharityFundFunctions.CharityFund
Throw New NotSupportedException()
End Function
    Friend Function LoadChartOfAccounts(data() As Byte) As ChartOfAccountsFunctions.ChartData
Throw New NotSupportedException()
End Function
    Friend Function LoadCostCode(data() As Byte) As CostCodeFunctions.CostCode
Throw New NotSupportedException()
End Function
    Friend Function LoadCountry(data() As Byte) As CountryFunctions.Country
Throw New NotSupportedException()
End Function
    Friend Function LoadCurrency(data() As Byte) As CurrencyFunctions.Currency
Throw New NotSupportedException()
End Function
    Friend Function LoadCustomer(data() As Byte) As CustomerFunctions.Customer
Throw New NotSupportedException()
End Function
    Friend Function LoadDepartment(data() As Byte) As DepartmentFunctions.DepartmentCode
Throw New NotSupportedException()
End Function
    Friend Function LoadFinancialBudget(data() As Byte, coString As String) As FinancialBudgetFunctions.FinancialBudget
Throw New NotSupportedException()
End Function
    Friend Function LoadGoodsReceivedNote(URN As String, data() As Byte, withLineItems As Boolean) As GoodsNoteFunctions.GoodsReceivedNote
Throw New NotSupportedException()
End Function
    Friend Function LoadHeader(ByVal URN As String, data() As Byte) As HeaderData
Throw New NotSupportedException()
End Function
    Friend Function LoadSalesInvoice(invoiceNumber As Integer, data() As Byte, doNotLoadLines As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
    Friend Function LoadLineItem(data() As Byte, documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
    Friend Function LoadNominal(data() As Byte, ByVal Refn As String, mode As Constants.ConnectionMode) As NominalFunctions.NominalCode
Throw New NotSupportedException()
End Function
    Friend Function LoadPrice(data() As Byte, priceReference As String) As Price
Throw New NotSupportedException()
End Function
    Friend Function LoadPriceList(data() As Byte, priceListReference As String) As PriceList
Throw New NotSupportedException()
End Function
    Friend Function LoadProduct(data() As Byte, ByVal stockCode As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
    Friend Function LoadProject(data() As Byte) As ProjectFunctions.Project
Throw New NotSupportedException()
End Function
    Friend Function LoadProjectStatus(data() As Byte) As ProjectStatus
Throw New NotSupportedException()
End Function
    Friend Function LoadResourceEntry(data() As Byte) As SageTransaction
Throw New NotSupportedException()
End Function
    Friend Function LoadProjectTransaction(data() As Byte) As ProjectTransaction
Throw New NotSupportedException()
End Function
    Friend Function LoadPurchaseOrder(URN As Integer, data() As Byte, doNotLoadLines As Boolean) As PurchaseOrderFunctions.PurchaseOrder
Throw New NotSupportedException()
End Function
    Friend Function LoadLedgerRecord(data() As Byte) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function LoadSalesOrder(orderNumber As Integer, data() As Byte, doNotLoadLines As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
    Friend Sub LoadSetupData()
Throw New NotSupportedException()
End Sub
    Friend Function LoadSplitData(data() As Byte) As SplitData
Throw New NotSupportedException()
End Function
    Friend Function LoadTransactionRecord(data() As Byte) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Function ReadLeadingText(data() As Byte) As String
Throw New NotSupportedException()
End Function
    Friend Function LoadStockTransaction(stockCode As String, data() As Byte) As StockUpdateFunctions.StockTransaction
Throw New NotSupportedException()
End Function
    Friend Function LoadSupplier(data() As Byte, ByVal Refn As String) As SupplierFunctions.SupplierCode
Throw New NotSupportedException()
End Function
    Friend Sub LoadTaxCodes()
Throw New NotSupportedException()
End Sub
End Module
' skeleton of LedgerRecordReader.vb
Module LedgerRecordReader
    Friend Function BuildInvoice(ByVal INVOICE_NUMBER As Integer, ByVal dataIn() As Byte, excludeLineItems As Boolean) As SalesInvoiceFunctions.Invoice
Throw New NotSupportedException()
End Function
    Friend Function BuildLineItem(ByVal dataIn() As Byte, documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
Throw New NotSupportedException()
End Function
    Friend Function BuildProductCode(ByVal dataIn() As Byte, stockCode As String) As ProductFunctions.ProductCode
Throw New NotSupportedException()
End Function
    Friend Function BuildAccountRecord(ByVal dataIn() As Byte) As ImportHelpers.ImportRecord
Throw New NotSupportedException()
End Function
    Friend Function BuildSalesOrder(ByVal ORDER_NUMBER As Integer, ByVal dataIn() As Byte, excludeLineItems As Boolean) As SalesOrderFunctions.SalesOrder
Throw New NotSupportedException()
End Function
End Module
' skeleton of RecordsetReader.vb
Friend NotInheritable Class RecordsetReader
    Private connection As Object
    Private recordset As Object
    Private tableName As String
    Private filterFields As List(Of String)
    Private filterClauses As List(Of String)
    Private selectColumns As List(Of String)
    Friend Sub New(tableName As String)
End Sub
    Friend Sub AddSelectColumn(column As String)
Throw New NotSupportedException()
End Sub
    Friend Sub AddFilter(field As String, clause As String)
Throw New NotSupportedException()
End Sub
    Friend Sub BuildAndExecute()
Throw New NotSupportedException()
End Sub
    Friend Sub OpenConnection()
Throw New NotSupportedException()
End Sub
    Friend Function IsAtEnd() As Boolean
Throw New NotSupportedException()
End Function
    Friend Function GetFieldValue(fieldName As String) As Object
Throw New NotSupportedException()
End Function
    Friend Sub AdvanceRecord()
Throw New NotSupportedException()
End Sub
    Friend Sub CloseAll()
Throw New NotSupportedException()
End Sub
End Class
' skeleton of SolraTecProcessing.vb (ImportHelpers)
Module ImportHelpers
  Partial Public NotInheritable Class ImportRecord
    Public AccountReference As String
    Public Name As String
    Public Address1 As String
    Public Address2 As String
    Public Address3 As String
    Public Address4 As String
    Public Address5 As String
    Public Analysis1 As String
    Public Analysis2 As String
    Public Analysis3 As String
    Public Analysis4 As String
    Public Analysis5 As String
    Public StockCode As String
    Public JobReference As String
    Public TakenBy As String
    Private currentRow As Integer
    Public RowCount As Integer
    Public Sub New()
End Sub
End Class
End Module
' skeleton of ThirdPartyUtilities.Sage50AccountsDataClasses.Sage50AccountsDataBase.PCONTRNX.vb
Friend NotInheritable Class SageTransaction
    Inherits SageDataObject
    Private Shared m_dataPath As String
    Private Shared m_dataVersion As Integer
    Friend Shared CompanyCode As String
    Private Shared m_blockSize As Integer
    Private m_lineNumber As Integer
    Private m_sequence As Integer
    Private m_note As String
    Private m_postDate As DateTime
    Private m_flags As Short
    Private m_accountCode As String
    Private m_customerName As String
    Private m_jobNumber As Integer
    Private m_unitName As String
    Private m_unitCount As Integer
    Private m_batchNumber As Integer
    Private Shared m_loaded As Boolean
    Private Shared m_lock As Object
    Private Shared m_records As List(Of SageTransaction)
    Shared Sub New()
End Sub
    Friend Shared Function GetDataPath() As String
Throw New NotSupportedException()
End Function
    Friend Shared Sub SetDataPath(ByVal dataPath As String)
Throw New NotSupportedException()
End Sub
    Friend Shared Function GetDataVersion() As Integer
Throw New NotSupportedException()
End Function
    Friend Shared Sub SetDataVersion(ByVal dataVersion As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Function GetBlockSize() As Integer
Throw New NotSupportedException()
End Function
    Friend Shared Sub SetBlockSize(ByVal blockSize As Integer)
Throw New NotSupportedException()
End Sub
    Public Property Amount As Decimal
    Friend Function GetLineNumber() As Integer
Throw New NotSupportedException()
End Function
    Friend Sub SetLineNumber(ByVal lineNumber As Integer)
Throw New NotSupportedException()
End Sub
    Friend Function GetSequence() As Integer
Throw New NotSupportedException()
End Function
    Friend Sub SetSequence(ByVal sequence As Integer)
Throw New NotSupportedException()
End Sub
    Friend Function GetNote() As String
Throw New NotSupportedException()
End Function
    Friend Sub SetNote(ByVal note As String)
Throw New NotSupportedException()
End Sub
    Friend Function GetPostDate() As DateTime
Throw New NotSupportedException()
End Function
    Friend Sub SetPostDate(ByVal postDate As DateTime)
Throw New NotSupportedException()
End Sub
    Friend Function GetFlags() As Short
Throw New NotSupportedException()
End Function
    Friend Sub SetFlags(ByVal flags As Short)
Throw New NotSupportedException()
End Sub
    Public Property Details As String
    Friend Function GetAccountCode() As String
Throw New NotSupportedException()
End Function
    Friend Sub SetAccountCode(ByVal accountCode As String)
Throw New NotSupportedException()
End Sub
    Friend Function GetCustomerName() As String
Throw New NotSupportedException()
End Function
    Friend Sub SetCustomerName(ByVal customerName As String)
Throw New NotSupportedException()
End Sub
    Friend Function GetJobNumber() As Integer
Throw New NotSupportedException()
End Function
    Friend Sub SetJobNumber(ByVal jobNumber As Integer)
Throw New NotSupportedException()
End Sub
    Public Property Quantity As Decimal
    Public Property Rate As Decimal
    Public Property Reference As String
    Public Property Resource As Integer
    Friend Function GetUnitName() As String
Throw New NotSupportedException()
End Function
    Friend Sub SetUnitName(ByVal unitName As String)
Throw New NotSupportedException()
End Sub
    Friend Function GetUnitCount() As Integer
Throw New NotSupportedException()
End Function
    Friend Sub SetUnitCount(ByVal unitCount As Integer)
Throw New NotSupportedException()
End Sub
    Friend Function GetBatchNumber() As Integer
Throw New NotSupportedException()
End Function
    Friend Sub SetBatchNumber(ByVal batchNumber As Integer)
Throw New NotSupportedException()
End Sub
    Public Property TransactionID As Integer
    Public Property [Type] As Integer
    Public Property TypeMnemonic As String
    Public Property typeName As String
    Public Property recordNumber As Integer
    Private Shared Function IsLoaded() As Boolean
Throw New NotSupportedException()
End Function
    Private Shared Sub SetLoaded(ByVal loaded As Boolean)
Throw New NotSupportedException()
End Sub
    Friend Overrides Function getRecordNumber() As Integer
Throw New NotSupportedException()
End Function
    Friend Shared Sub EnsureRecordsLoaded()
Throw New NotSupportedException()
End Sub
    Friend Shared Sub SetRecords(ByVal newRecords As List(Of SageTransaction))
Throw New NotSupportedException()
End Sub
    Friend Shared Function GetRecords() As List(Of SageTransaction)
Throw New NotSupportedException()
End Function
    Friend Shared Sub ClearRecords()
Throw New NotSupportedException()
End Sub
    Friend Shared Sub LoadRecords(ByVal version As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Function ReadRecordKind(ByVal data As Byte()) As Integer
Throw New NotSupportedException()
End Function
    Friend Shared Function ReadRecordIndex(ByVal data As Byte()) As Integer
Throw New NotSupportedException()
End Function
    Friend Shared Function ParseRecord(ByVal version As Integer, ByVal data As Byte(), ByVal transactionId As Integer, ByVal recordIndex As Integer, ByVal validate As Boolean) As SageTransaction
Throw New NotSupportedException()
End Function
    Public Overrides Function toCode() As String
Throw New NotSupportedException()
End Function
    Friend Shared Function CreateBatch(ByVal batchSize As Integer) As SageDataBatch
Throw New NotSupportedException()
End Function
End Class
' skeleton of LedgerRecord.vb
Public NotInheritable Class LedgerRecord
    Inherits SageDataObject
    Public Sub New()
End Sub
    Private _code As String
    Public Property Code() As String
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As String)
End Set
End Property
    Private _sequence As Integer
    Public Property Sequence() As Integer
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Integer)
End Set
End Property
    Private _title As String
    Public Property Title() As String
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As String)
End Set
End Property
    Private _amount As Decimal
    Public Property Amount() As Decimal
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Decimal)
End Set
End Property
    Private _postDate As Date
    Public Property PostDate() As Date
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Date)
End Set
End Property
    Private _period As Integer
    Public Property Period() As Integer
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Integer)
End Set
End Property
    Private _description As String
    Public Property Description() As String
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As String)
End Set
End Property
    Private _flags As Integer
    Public Property Flags() As Integer
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Integer)
End Set
End Property
    Private _balance As Double
    Public Property Balance() As Double
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Double)
End Set
End Property
    Private _department As Integer
    Public Property Department() As Integer
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Integer)
End Set
End Property
    Private _project As Integer
    Public Property Project() As Integer
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Integer)
End Set
End Property
    Private _category As Integer
    Public Property Category() As Integer
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Integer)
End Set
End Property
    Private _dueDate As Date
    Public Property DueDate() As Date
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Date)
End Set
End Property
    Private _kind As Integer
    Public Property Kind() As Integer
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Integer)
End Set
End Property
    Private _createdDate As Date
    Public Property CreatedDate() As Date
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Date)
End Set
End Property
    Private _note As String
    Public Property Note() As String
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As String)
End Set
End Property
    Private _blockNumber As Integer
    Public Property BlockNumber() As Integer
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Integer)
End Set
End Property
    Private _linkNumber As Integer
    Public Property LinkNumber() As Integer
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Integer)
End Set
End Property
    Private _checksum As Integer
    Public Property Checksum() As Integer
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Integer)
End Set
End Property
    Private _memo As String
    Public Property Memo() As String
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As String)
End Set
End Property
    Private _sequenceNumber As Integer
    Public Property SequenceNumber() As Integer
Get
Throw New NotSupportedException()
End Get
Set(ByVal value As Integer)
End Set
End Property
    Private Shared _records As List(Of LedgerRecord)
    Friend Shared _dataFileName As String
    Private Shared _cachePopulated As Boolean
    Private Shared _recordsByGroup As Dictionary(Of Integer, List(Of LedgerRecord))
    Private Shared _cacheLock As Object
    Private Shared _recordsByNumber As Dictionary(Of Integer, LedgerRecord)
    Friend Shared Function GetRecordsForGroup(companyNumber As Integer, includeInactive As Boolean) As List(Of LedgerRecord)
Throw New NotSupportedException()
End Function
    Friend Shared Function FindRecord(companyNumber As Integer, recordNumber As Integer, refreshRecord As Boolean) As LedgerRecord
Throw New NotSupportedException()
End Function
    Private Shared Sub LoadCache(mode As ZenneRo.Constants.ConnectionMode)
Throw New NotSupportedException()
End Sub
    Friend Shared Sub LoadRecordsFromFile(sdfVersion As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Function ReadRecordChain(firstUsageRecordNumber As Integer, refreshRecord As Boolean) As List(Of LedgerRecord)
Throw New NotSupportedException()
End Function
    Friend Shared Function FindParentRecord(record As LedgerRecord) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Shared Function ReadRecordByNumber(recordNumber As Integer) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Shared Function ParseRecord(sdfVersion As Integer, recordBytes As Byte(), recordNumber As Integer, refreshRecord As Boolean) As LedgerRecord
Throw New NotSupportedException()
End Function
    Friend Shared Function SaveRecord(record As LedgerRecord) As Boolean
Throw New NotSupportedException()
End Function
    Friend Shared Sub CacheRecords(listOfRecords As List(Of LedgerRecord))
Throw New NotSupportedException()
End Sub
    Friend Shared Sub IndexRecordsByGroup(listOfRecords As List(Of LedgerRecord))
Throw New NotSupportedException()
End Sub
    Friend Shared Sub ClearCache()
Throw New NotSupportedException()
End Sub
    Friend Sub Refresh()
Throw New NotSupportedException()
End Sub
    Private Sub setAllChangedFields(ByRef dom As Object)
Throw New NotSupportedException()
End Sub
    Public Overrides Function toCode() As String
Throw New NotSupportedException()
End Function
    Friend Overrides Function getRecordNumber() As Integer
Throw New NotSupportedException()
End Function
End Class
' skeleton of DataCacheRefresher.vb
Friend NotInheritable Class DataCacheRefresher
    Private Shared cachedTables As List(Of String)
    Private Shared cacheInfo As Dictionary(Of String, CacheBuffer)
    Private Shared fileWatchers As Dictionary(Of String, FileSystemWatcher)
    Private Shared threadContext As IndexHolder
    Private Shared initialDataLoadDone As Boolean
    Private Shared initialDataLoadDoneLock As Object
    Private Shared companyDatabaseLock As Object
    Private Shared companyDataCachesInProgress As List(Of String)
    Friend Sub New(service As BackgroundServiceManagement.BackgroundService, context As IndexHolder)
End Sub
    Friend Shared Function IsInitialLoadComplete() As Boolean
Throw New NotSupportedException()
End Function
    Friend Sub Execute()
Throw New NotSupportedException()
End Sub
    Private Sub waitForInitialisationComplete()
Throw New NotSupportedException()
End Sub
    Private Sub startCompanyDatabaseCache()
Throw New NotSupportedException()
End Sub
    Private Sub refreshLocalCacheFiles()
Throw New NotSupportedException()
End Sub
    Private Sub startLicensedModuleProcessing(dataCacheFilesConfig As List(Of CacheFileSettings))
Throw New NotSupportedException()
End Sub
    Private Sub checkForChangedFiles(dataCacheFilesConfig As List(Of CacheFileSettings), config As FilterOptions)
Throw New NotSupportedException()
End Sub
    Private Sub loadCacheFiles(ByRef dataCacheFilesConfig As List(Of CacheFileSettings), config As FilterOptions, priorToLoad As Boolean, loadOrder As Integer)
Throw New NotSupportedException()
End Sub
    Private Function processCacheFile(ByRef cacheFile As CacheFileSettings, folder As String) As Boolean
Throw New NotSupportedException()
End Function
    Private Shared Sub doInitialDataLoad(cacheFile As CacheFileSettings, fileData As SageDataCacheFileData, folder As String)
Throw New NotSupportedException()
End Sub
    Private Shared Sub refreshInMemoryData(cacheFile As CacheFileSettings)
Throw New NotSupportedException()
End Sub
    Friend Shared Sub HandleFileChanged(tableName As String)
Throw New NotSupportedException()
End Sub
    Friend Shared Sub LoadProcessTables(processKind As ModuleNameHelper.ModuleKind)
Throw New NotSupportedException()
End Sub
    Private Sub watchTable(ByVal filePath As String)
Throw New NotSupportedException()
End Sub
    Private Sub stopWatchingTables()
Throw New NotSupportedException()
End Sub
    Private Sub removeOldTables()
Throw New NotSupportedException()
End Sub
    Private Function getDataCacheConfigFromDB() As List(Of CacheFileSettings)
Throw New NotSupportedException()
End Function
    Friend Shared Function FindDataFile(ByVal key As String) As CacheFileSettings
Throw New NotSupportedException()
End Function
    Friend Shared Function GetBooleanFlag(ByVal key As String) As Boolean
Throw New NotSupportedException()
End Function
    Private Shared Function getListFromDatabase(ByVal key As String, ByVal logContext As Integer) As List(Of String)
Throw New NotSupportedException()
End Function
    Friend Shared Sub SetListMembership(ByVal entry As String, ByVal key As String, ByVal include As Boolean, ByVal logContext As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Function ListContains(ByVal entry As String, ByVal key As String, ByVal logContext As Integer) As Boolean
Throw New NotSupportedException()
End Function
    Friend Shared Sub RunServiceCommand(ByVal command As String)
Throw New NotSupportedException()
End Sub
    Friend Shared Function CheckCommandResult(ByVal command As String) As Boolean
Throw New NotSupportedException()
End Function
    Friend Shared Sub SaveFileData(ByRef fileData As SageDataCacheFileData)
Throw New NotSupportedException()
End Sub
    Private Shared Function isCachedTable(ByVal tablename As String) As Boolean
Throw New NotSupportedException()
End Function
    Friend Shared Function LoadFileData(sageDataPath As String, ByVal tablename As String) As SageDataCacheFileData
Throw New NotSupportedException()
End Function
    Friend Shared Function AnyDataCached() As Boolean
Throw New NotSupportedException()
End Function
    Friend Shared Function ReadSettingValue(key As String) As String
Throw New NotSupportedException()
End Function
    Friend Shared Function LoadFilesForTable(ByVal key As String) As List(Of CacheFileSettings)
Throw New NotSupportedException()
End Function
    Friend Shared Sub RegisterTable(ByVal tableName As String, ByVal processBy As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Sub RunGuardedProcess(tableName As String, records As RecordBatch, sageDataType As Integer)
Throw New NotSupportedException()
End Sub
    Private Shared Function companyDataCacheInProgress(login As String) As Boolean
Throw New NotSupportedException()
End Function
    Private Shared Sub addCompanyDataCacheInProgress(login As String)
Throw New NotSupportedException()
End Sub
    Private Shared Sub removeCompanyDataCacheInProgress(login As String)
Throw New NotSupportedException()
End Sub
    Private Shared Sub notifyModules(tableName As String, records As RecordBatch, sageDataType As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Sub ProcessWhenReady(ByVal key As String)
Throw New NotSupportedException()
End Sub
    Friend Shared Function WaitForInitialLoad(ByVal description As String, ByVal timeoutMessage As String) As Boolean
Throw New NotSupportedException()
End Function
    Public Delegate Function ConditionCheck() As Boolean
End Class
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
' skeleton of PurchaseOrderControlWebIntegration.vb
Friend Module PurchaseOrderControlWebIntegration
Partial Friend Class BackgroundServiceBinding
Friend Shared Sub RecordOperation(ParamArray args() As Object)
Throw New NotSupportedException()
End Sub
Friend Shared Sub RecordLiveOperation(ParamArray args() As Object)
Throw New NotSupportedException()
End Sub
Friend Shared Sub SendUpdate(ParamArray args() As Object)
Throw New NotSupportedException()
End Sub
End Class
    Private _procsUpdated As Boolean
    Private _procsExpected As List(Of String)
    Friend NotInheritable Class BackgroundServiceBinding
        Private _holder As IndexHolder
        Friend Sub New(service As BackgroundServiceManagement.BackgroundService, holder As IndexHolder)
End Sub
End Class
<Serializable()>
<Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PocObjectTO
        Public objectName As String
        Public objectValue As String
End Class
<Serializable()>
<Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PurchaseOrderAuditTO
        Public id As Integer
        Public poId As Integer
        Public authoriserUserId As Integer
        Public status As String
        Public updateDate As Date
End Class
<Serializable()>
<Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PurchaseOrderTO
        Public Property id As Integer
        Public Property po As String
        Public Property ownerEmailAddress As String
        Public Property name As String
        Public raisedByName As String
        Public raisedByEmailAddress As String
        Public status As String
        Public awaitingAuthorisationInGroup As Integer
        Public updateDate As Date
        Public ORDER_NUMBER As Integer
        Public raisedInTeam As Integer
End Class
<Serializable()>
<Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PocSettingsTO
        Public globalSettings As String
End Class
<Serializable()>
<Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PurchaseOrderAuthorisationGroupTO
        Public id As Integer
        Public parentGroup As Integer
        Public groupInfo As String
End Class
<Serializable()>
<Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PurchaseOrderAuthoriserTO
        Public userEmailAddress As String
        Public groupId As Integer
        Public authorisationLimit As Integer
        Public active As Boolean
End Class
<Serializable()>
<Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PoEmailTemplateTO
        Public id As Integer
        Public templateType As Integer
        Public name As String
        Public subject As String
        Public header As String
        Public html As String
        Public footer As String
End Class
<Serializable()>
<Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PurchaseOrderUserRightsTO
        Public Property id As Integer
        Public Property emailAddress As String
        Public Property restrictions As String
        Public Property authorisationGroup As Integer
End Class
<Serializable()>
<Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PoDeliveryTO
        Public Property id As Integer
        Public Property poId As Integer
        Public Property lineNumber As Integer
        Public Property delivered As Boolean
End Class
<Serializable()>
<Global.System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, StripAfterObfuscation:=False, Feature:="renaming")>
    Public Class PoDeliveryAuditTO
        Public id As Integer
        Public poId As Integer
        Public lineNumber As Integer
        Public deliveryOrCorrection As String
        Public quantity As Decimal
        Public comment As String
        Public userId As Integer
        Public updateDate As Date
End Class
End Module
' skeleton of DaybookImportWatcher.vb
Public NotInheritable Class DaybookImportWatcher
    Private Shared watchers As List(Of System.IO.FileSystemWatcher)
    Private Shared indexHolder As IndexHolder
    Friend Sub New(service As ZenneRo.BackgroundServiceManagement.BackgroundService, holder As IndexHolder)
End Sub
    Friend Sub Start()
Throw New NotSupportedException()
End Sub
    Private Sub StartWatching()
Throw New NotSupportedException()
End Sub
    Private Sub AddWatcher(folder As String, ByRef createdHandler As System.IO.FileSystemEventHandler, ByRef renamedHandler As System.IO.RenamedEventHandler)
Throw New NotSupportedException()
End Sub
    Private Sub RemoveWatchers()
Throw New NotSupportedException()
End Sub
    Private Shared Sub OnFileCreated(sender As Object, e As System.IO.FileSystemEventArgs)
Throw New NotSupportedException()
End Sub
    Private Shared Sub OnFileRenamed(sender As Object, e As System.IO.RenamedEventArgs)
Throw New NotSupportedException()
End Sub
    Private Shared Sub HandleFile(filePath As String)
Throw New NotSupportedException()
End Sub
    Private Shared queuedFiles As List(Of String)
    Private Shared Sub QueueFile(filePath As String)
Throw New NotSupportedException()
End Sub
    Friend Shared Function GetBaseFolder() As String
Throw New NotSupportedException()
End Function
    Friend Shared Function GetImportFolder() As String
Throw New NotSupportedException()
End Function
    Friend Shared Function GetProcessedFolder() As String
Throw New NotSupportedException()
End Function
    Friend Shared Function GetErrorFolder() As String
Throw New NotSupportedException()
End Function
    Friend Shared Function GetArchiveFolder() As String
Throw New NotSupportedException()
End Function
    Friend Shared Sub EnsureFolders()
Throw New NotSupportedException()
End Sub
    Friend Shared Sub MoveToProcessed(filePath As String)
Throw New NotSupportedException()
End Sub
    Friend Shared Sub MoveToError(filePath As String)
Throw New NotSupportedException()
End Sub
    Private Shared Sub MoveFile(targetFolder As String, filePath As String)
Throw New NotSupportedException()
End Sub
End Class
' skeleton of LogForwarder.vb
Friend Module LogForwarder
    Friend Sub ForwardLog(ByVal level As LogLevel, ByVal moduleKind As ModuleNameHelper.ModuleKind, ByVal message As String, ByVal transactionID As Int32)
Throw New NotSupportedException()
End Sub
End Module
' skeleton of CompanySettings.vb
Friend NotInheritable Class CompanySettings
    Private _index As Integer
    Private _label As String
    Private _enabled As Boolean
    Private _sequence As Integer
    Private _code As String
    Private _description As String
    Private _reference As String
    Private _category As String
    Private _currency As String
    Private _visible As Boolean
    Private _notes As String
    Private _prefix As String
    Private _suffix As String
    Private _region As String
    Private _locked As Boolean
    Private _title As String
    Private _owner As String
    Private _host As String
    Private _port As Integer
    Public Sub New()
End Sub
    Friend Function Index2() As Integer
Throw New NotSupportedException()
End Function
    Friend Sub Index2(ByVal pIndex As Integer)
Throw New NotSupportedException()
End Sub
    Friend Function Label() As String
Throw New NotSupportedException()
End Function
    Friend Sub Label(ByVal pLabel As String)
Throw New NotSupportedException()
End Sub
    Friend Function Enabled() As Boolean
Throw New NotSupportedException()
End Function
    Friend Sub Enabled(ByVal pEnabled As Boolean)
Throw New NotSupportedException()
End Sub
    Friend Function Sequence2() As Integer
Throw New NotSupportedException()
End Function
    Friend Sub Sequence2(ByVal pSequence As Integer)
Throw New NotSupportedException()
End Sub
    Friend Function Code() As String
Throw New NotSupportedException()
End Function
    Friend Sub Code(ByVal pCode As String)
Throw New NotSupportedException()
End Sub
    Friend Function Description2() As String
Throw New NotSupportedException()
End Function
    Friend Sub Description2(ByVal pDescription As String)
Throw New NotSupportedException()
End Sub
    Friend Function Reference2() As String
Throw New NotSupportedException()
End Function
    Friend Sub Reference2(ByVal pReference As String)
Throw New NotSupportedException()
End Sub
    Friend Function Category2() As String
Throw New NotSupportedException()
End Function
    Friend Sub Category2(ByVal pCategory As String)
Throw New NotSupportedException()
End Sub
    Friend Function Currency2() As String
Throw New NotSupportedException()
End Function
    Friend Sub Currency2(ByVal pCurrency As String)
Throw New NotSupportedException()
End Sub
    Friend Function Visible() As Boolean
Throw New NotSupportedException()
End Function
    Friend Sub Visible(ByVal pVisible As Boolean)
Throw New NotSupportedException()
End Sub
    Friend Function Notes2() As String
Throw New NotSupportedException()
End Function
    Friend Sub Notes2(ByVal pNotes As String)
Throw New NotSupportedException()
End Sub
    Friend Function Prefix2() As String
Throw New NotSupportedException()
End Function
    Friend Sub Prefix2(ByVal pPrefix As String)
Throw New NotSupportedException()
End Sub
    Friend Function Suffix2() As String
Throw New NotSupportedException()
End Function
    Friend Sub Suffix2(ByVal pSuffix As String)
Throw New NotSupportedException()
End Sub
    Friend Function Region2() As String
Throw New NotSupportedException()
End Function
    Friend Sub Region2(ByVal pRegion As String)
Throw New NotSupportedException()
End Sub
    Friend Function Locked() As Boolean
Throw New NotSupportedException()
End Function
    Friend Sub Locked(ByVal pLocked As Boolean)
Throw New NotSupportedException()
End Sub
    Friend Function Title2() As String
Throw New NotSupportedException()
End Function
    Friend Sub Title2(ByVal pTitle As String)
Throw New NotSupportedException()
End Sub
    Friend Function Owner2() As String
Throw New NotSupportedException()
End Function
    Friend Sub Owner2(ByVal pOwner As String)
Throw New NotSupportedException()
End Sub
    Friend Function Host2() As String
Throw New NotSupportedException()
End Function
    Friend Sub Host2(ByVal pHost As String)
Throw New NotSupportedException()
End Sub
    Friend Function Port() As Integer
Throw New NotSupportedException()
End Function
    Friend Sub Port(ByVal pPort As Integer)
Throw New NotSupportedException()
End Sub
    Friend Shared Function BuildKeySuffix(ByVal pCompanyNo As Integer) As String
Throw New NotSupportedException()
End Function
    Friend Shared Function LoadAll() As List(Of CompanySettings)
Throw New NotSupportedException()
End Function
    Friend Shared Sub SaveAll(pCompanySettings As List(Of CompanySettings))
Throw New NotSupportedException()
End Sub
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
' skeleton of SageDataCache.vb
Friend NotInheritable Class SageDataCache(Of thisObject As Class)
    Private Shared lastActions As Dictionary(Of String, Date)
    Friend Shared Function Fetch(pObjectType As String) As thisObject
Throw New NotSupportedException()
End Function
    Friend Shared Function Query(pObjectType As String, pExport As Boolean) As List(Of SageDataObject)
Throw New NotSupportedException()
End Function
    Friend Shared Function QueryRows(pObjectType As String) As List(Of SageDataObject)
Throw New NotSupportedException()
End Function
    Friend Shared Function Deserialize(pObjectType As String, pExportedObjects As List(Of SageDataObject)) As thisObject
Throw New NotSupportedException()
End Function
    Private Shared Function dupCheck(pObjectType As String, pLastDate As Date) As Boolean
Throw New NotSupportedException()
End Function
End Class
' skeleton of ConsoleProgramFunctions.vb (EmailDispatcher)
Friend Module EmailDispatcher
    Private _sendingBatchEmails As Boolean
    Friend Sub QueueEmail(ByVal orgSubject As String, ByVal orgBody As String, ByVal toAddresses As List(Of String), ByVal toName As String, ByVal orgHTMLBody As String, ByVal orgCCAddresses As List(Of String), ByVal replyToEmail As String, ByVal replyToName As String, ByVal errEmailSubject As String, orgConnID As Integer, fileNames As List(Of String), sendBatchAsIndividualEmails As Boolean)
Throw New NotSupportedException()
End Sub
    Friend Sub StartSending(ByVal orgConnID As Integer)
Throw New NotSupportedException()
End Sub
    Private Sub sendBatchEmailsThread()
Throw New NotSupportedException()
End Sub
    Private Function getItemList(orgConnID As Integer) As List(Of ZenneRo.Email.EmailDispatch)
Throw New NotSupportedException()
End Function
    Private Sub sendBatchCreditorMonthlySummaries(itemId As Integer, orgConnID As Integer)
Throw New NotSupportedException()
End Sub
    Private Sub sendBatchItemFailed(itemId As Integer, orgConnID As Integer)
Throw New NotSupportedException()
End Sub
End Module
' skeleton of ModuleNameHelper.vb
Module ModuleNameHelper
    Friend Enum ModuleKind
PH_HULL_DAYBOOK_IMPORTER = 100
PURCHASE_ORDER_PROCESSING
CUSTOMER_PROCESSING
CRM_ACCOUNTS_PRODUCTS_INTEGRATION
PROJECT_COSTING
BULK_INVOICING
SYSTEM
PI_INTEGRATION
DRALANIX_INTEGRATION
DB_SYNC_SALES_LEDGER
BULLHORN_INTEGRATION
CREDIT_LIMIT_BREACH_NOTIFICATIONS
TRANSACTION_IMPORTER
WELLATIA_DAYBOOK_IMPORTER
BOM_STOCK_QUANTITY_ADJUSTER
DATA_CACHE
End Enum
    Friend Function GetModuleDisplayName(c As ModuleKind) As String
Throw New NotSupportedException()
End Function
    Friend Function ToModuleKind(c As AdvantageCommonCode.Licencing.OperationId) As ModuleKind
Throw New NotSupportedException()
End Function
End Module
' skeleton of DataCacheClasses.vb
Public Module DataCacheClasses
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
<Serializable()>
    Public Enum SageDataCacheFileType
ACCOUNTS = 0
PAYROLL = 1
End Enum
<Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)>
<Serializable()>
    Public Class SageDataCacheFileData
        Public Property table As String
        Public Property sageDataPath As String
        Public Property timestamp As Date
        Friend Property data As List(Of SageDataObjectWithHash)
        Public Property existsInDatabase As Boolean
        Public Property updateRunning As Boolean
        Public Property mostRecentRefreshRequestedTimestamp As Date
        Public Property initialDataLoadDone As Boolean
End Class
    Friend Class ArrayContractResolver
        Inherits DefaultContractResolver
        Protected Overrides Function CreateContract(objectType As Type) As JsonContract
Throw New NotSupportedException()
End Function
End Class
    Friend Class CacheBuffer
        Public sb As StringBuilder
        Public enumerators As List(Of Object)
        Public sbiterator As Integer
        Public fields As List(Of CacheRecord)
        Friend Sub New()
End Sub
End Class
    Friend Class CacheRecord
        Public fieldName As String
        Public fieldValue As List(Of Object)
        Friend Sub New()
End Sub
        Friend Sub New(fieldName As String, fieldValue As List(Of Object))
End Sub
End Class
    Friend Class FilterOptions
        Public Property isPreset As Boolean
        Public Property preset As String
        Public Property allFields As Boolean
        Public Property allChildren As String
End Class
    Friend Class ReservedPlaceholder
End Class
    Friend Class CacheFileSettings
        Public Property tableName As String
        Public Property dataPath As String
        Public Property fileType As SageDataCacheFileType
        Public Property isEnabled As Boolean
        Public Property isRunning As Boolean
        Public Property retryCount As Integer
        Public Property loadCompleted As Boolean
End Class
End Module
' skeleton of ZenneRoRequestResponseMessageClasses.vb (RecordBatch)
Friend NotInheritable Class RecordBatch
    Private buyersToCopy As List(Of String)
    Private shelvesToCopy As List(Of String)
    Private usersToCopy As List(Of String)
    Friend Sub New()
End Sub
    Friend Function getBuyersToCopy() As List(Of String)
Throw New NotSupportedException()
End Function
    Friend Sub setBuyersToCopy(value As List(Of String))
Throw New NotSupportedException()
End Sub
    Friend Function getShelvesToCopy() As List(Of String)
Throw New NotSupportedException()
End Function
    Friend Sub setShelvesToCopy(value As List(Of String))
Throw New NotSupportedException()
End Sub
    Friend Function getUsersToCopy() As List(Of String)
Throw New NotSupportedException()
End Function
    Friend Sub setUsersToCopy(value As List(Of String))
Throw New NotSupportedException()
End Sub
    Friend Function getListsAsJSONString(buyerOrShelf As LedgerDocumentFunctions.SageDocumentType, ByVal currentSerialisationStrings As Dictionary(Of String, String)) As String
Throw New NotSupportedException()
End Function
End Class
' skeleton of CacheFileManager.cms.vb
Friend NotInheritable Class CacheFileManager
    Protected FileBytes As Byte()
    Protected FileName As String
    Protected FileDirectory As String
    Protected FilePath As String
    Protected IsPrepared As Boolean
    Protected Sub New()
End Sub
    Protected Friend Sub New(ByVal Data As Byte())
End Sub
    Friend Function GetFilePath() As String
Throw New NotSupportedException()
End Function
    Friend Sub SetFileLocation(ByVal FileName As String, ByVal OutputDirectory As String)
Throw New NotSupportedException()
End Sub
    Friend Sub Prepare()
Throw New NotSupportedException()
End Sub
    Friend Shared Sub RunToolAndReplace(ByVal Source As String, ByVal Option1 As Integer, ByVal SourceFile As String, ByVal OutputFile As String, ByVal Option2 As Boolean)
Throw New NotSupportedException()
End Sub
End Class
' skeleton of SageDataObjectWithHash.vb
Friend NotInheritable Class SageDataObjectWithHash
    Private _obj As SageDataObject
    Private _hash As UInteger
    Friend Sub New(ByVal d As SageDataObject, ByVal h As UInteger)
End Sub
    Friend Function GetObject() As SageDataObject
Throw New NotSupportedException()
End Function
    Friend Sub SetObject(ByVal d As SageDataObject)
Throw New NotSupportedException()
End Sub
    Friend Function GetHash() As UInteger
Throw New NotSupportedException()
End Function
    Friend Sub SetHash(ByVal h As UInteger)
Throw New NotSupportedException()
End Sub
End Class
