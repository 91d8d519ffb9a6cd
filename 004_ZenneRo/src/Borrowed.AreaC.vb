' Borrowed.AreaC.vb: minimal copies of types owned by areas A and B of 004 (start, settings, data layer),
' holding only the members that area C's files call. The lead drops this file at merge in favour of the
' owners' types.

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
        SUPPLIER
        DocumentAccountCustomer
        DocumentAccountSupplier
        purchaseOrder
        sales
        sdoCustomer
        sdoSupplier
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

Friend Module ModuleNameHelper
    Friend Enum ModuleKind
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
End Module

Friend Module JsonSettings
    Friend DefaultOptions As New Newtonsoft.Json.JsonSerializerSettings With {.DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Local, .DateFormatString = "yyyy-MM-dd", .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore}
End Module

Friend NotInheritable Class RetryingRunner
    Friend Delegate Sub WorkItem()

    Friend Shared Function ExecuteWithLock(ByVal work As WorkItem, ByVal moduleKind As ModuleNameHelper.ModuleKind, ByVal taskName As String, ByVal successMessage As String, ByVal failureMessage As String, ByVal companyId As Integer, ByVal context As IndexHolder) As ServiceState
        work()
        Return New ServiceState
    End Function
End Class

Friend NotInheritable Class StartupCoordinator
    Friend Shared Function GetThreadContext() As IndexHolder
        Return New IndexHolder(0)
    End Function
End Class

Friend NotInheritable Class BorrowedSessionContext
    Private _companyId As Integer
    Friend Function GetCompanyId() As Integer
        Return _companyId
    End Function
    Friend Sub SetCompanyId(value As Integer)
        _companyId = value
    End Sub
End Class

''' <summary>The SQLite store behind Globals.Gateway, reduced to the calls area C makes.</summary>
Friend Class SchemaUpgradeScript
    Private ReadOnly connectionString As String
    Friend Sub New(connectionString As Object)
        Me.connectionString = "Data Source=" & CStr(connectionString)
    End Sub
    Friend Function ExecuteQuery(ByVal sqlStatement As String, ByVal sqlParameters As List(Of Object), ByVal callingLine As Integer) As DataTable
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
End Class

Partial Friend Module Globals
    Friend SessionContext As New BorrowedSessionContext
    Friend Gateway As SchemaUpgradeScript = Nothing
End Module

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

Friend Module HttpRequester
    Friend Function rq(json As String) As String
        Throw New NotSupportedException("HttpRequester.rq")
    End Function
End Module
