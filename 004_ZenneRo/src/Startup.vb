' Serves data load and data save requests by dispatching on a command string. Most load commands
' query a view through Globals.Database and put the records on a typed field of the response. A
' few commands first register a data entity with DataCacheRefresher, at most once per process
' through a shared set, and then read an in-memory list. Exceptions raised during dispatch become
' a response with operationSucceeded False and the exception message, so callers inspect the
' response instead of catching. JsonSettings holds process-wide paths, licence state, log
' thresholds and the JSON settings used for default objects. SingleInstanceLock builds a
' machine-wide mutex name from the assembly GUID plus a company key suffix and waits up to five
' seconds to own it.
Imports Newtonsoft.Json
Imports ZenneRo.DataLoadFunctions
Imports AdvantageCommonCode.Licencing
Imports AdvantageCommonCode.TransportClasses
Imports System.Threading
Imports System.Runtime.CompilerServices

Module DataLoadProcessor
    ''' <summary>
    ''' Names of data entities already registered with DataCacheRefresher in this process. The set
    ''' is created on the first load request and only ever grows, so each entity is registered at
    ''' most once.
    ''' </summary>
    Private blnDataLoadDataObjectsLoaded As HashSet(Of String) = Nothing

    ''' <summary>
    ''' Handles data load requests.
    ''' </summary>
    Friend Function dataLoadRequest(ByVal drmMessage As DataLoadRequestMessage, ByVal intCurrentMessageID As Integer, ByVal intCurrentSecondaryMessageID As Integer) As DataLoadResponseMessage
        ' The response starts as successful and only the Catch below clears the flag, so a command
        ' that matches no Case returns success with no data fields set.
        Dim drpMessage As New DataLoadResponseMessage() With {
            .operationSucceeded = True
        }
        ' This must run before any call to DataLoadLoadASHStructure, which reads the set without a
        ' null check.
        If blnDataLoadDataObjectsLoaded Is Nothing Then blnDataLoadDataObjectsLoaded = New HashSet(Of String)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54270288), 58001, 58, intCurrentMessageID)

        ' The service is enabled on every request before the command is examined, even for
        ' commands that match no Case.
        BackgroundServiceManagement.EnableService(StringTable.GetString(-54315481), True, intCurrentMessageID)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Data load request, " & drmMessage.command, 58000, 58, intCurrentMessageID)

        Dim lstDataRestrictionRules As DataLoadFunctions.RestrictionRules = drmMessage.dataRestrictionRules
        Try
            ' Each Case fills only the response field for its own command; every other field keeps
            ' its default.
            Select Case drmMessage.command
                Case "getCustomers"
                    ' The third and fourth arguments sit where the paged queries below pass the
                    ' sort column and direction, so these unfiltered lists all use the same fixed
                    ' ordering.
                    drpMessage.customers = Globals.Database.QueryRecords(Of CustomerFunctions.Customer)(agConstants.CUSTOMER_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                Case "getSupplierCodes"
                    drpMessage.supplierCodes = Globals.Database.QueryRecords(Of SupplierFunctions.SupplierCode)(agConstants.SUPPLIER_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                Case "getNominalCodes"
                    drpMessage.nominalCodes = Globals.Database.QueryRecords(Of NominalFunctions.NominalCode)(agConstants.NOMINAL_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                Case "getDepartmentCodes"
                    drpMessage.departmentCodes = Globals.Database.QueryRecords(Of DepartmentFunctions.DepartmentCode)(agConstants.DEPARTMENT_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                Case "getProjectCodes"
                    drpMessage.projectCodes = Globals.Database.QueryRecords(Of ProjectFunctions.Project)(agConstants.PROJECT_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                Case "getCostCodes"
                    drpMessage.costCodes = Globals.Database.QueryRecords(Of CostCodeFunctions.CostCode)(agConstants.COST_CODE_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                Case "getCharityFunds"
                    drpMessage.charityFunds = Globals.Database.QueryRecords(Of CharityFundFunctions.CharityFund)(agConstants.CHARITY_FUND_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                Case "getSetupData"
                    ' The view is registered and its cache made ready before getSetupData reads
                    ' it.
                    DataLoadLoadASHStructure(agConstants.ASH_SETUP_DATA_VIEW, intCurrentMessageID)
                    drpMessage.theSetupData = SetupDataFunctions.SetupData.getSetupData(ZenneRo.Constants.ConnectionMode.CurrentME, False)
                Case "getPriceLists"
                    drpMessage.priceLists = Globals.Database.QueryRecords(Of PriceList)(agConstants.SAGE_PRICE_LIST_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                    DataLoadLoadASHStructure(agConstants.SAGE_PRICE_LIST_VIEW, intCurrentMessageID)
                    ' The cached result from getPriceLists replaces the direct query result
                    ' assigned two lines above, so only this value reaches the client.
                    drpMessage.priceLists = PriceList.getPriceLists(ZenneRo.Constants.ConnectionMode.CurrentME, False)
                Case "getPrices"
                    drpMessage.prices = Globals.Database.QueryRecords(Of Price)(StringTable.GetString(-54352194), Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                Case "getCurrencies"
                    drpMessage.currencies = Globals.Database.QueryRecords(Of CurrencyFunctions.Currency)(agConstants.CURRENCY_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                Case "getProducts"
                    drpMessage.products = Globals.Database.QueryRecords(Of ProductFunctions.ProductCode)(agConstants.PRODUCT_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                Case "getStockCategories"
                    drpMessage.stockCategories = Globals.Database.QueryRecords(Of ProductFunctions.StockCategory)(StringTable.GetString(-54388754), Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                Case "getTaxCodes"
                    DataLoadLoadASHStructure(agConstants.SAGE_TAX_RATE_VIEW, intCurrentMessageID)
                    drpMessage.taxCodes = TaxFunctions.TaxCode.getTaxCodes(ZenneRo.Constants.ConnectionMode.CurrentME, False)
                Case "getCompanyAddresses"
                    DataLoadLoadASHStructure(StringTable.GetString(-54338325), intCurrentMessageID)
                    ' Unlike the other cached reads, this one uses ConnectionMode.All and keeps
                    ' only COMPANY-type addresses.
                    drpMessage.companyAddresses = AddressFunctions.SageAddress.getAddresses(ZenneRo.Constants.ConnectionMode.All, AddressFunctions.SageAddressTypes.COMPANY, False, Nothing)
                Case "getCustomerAddresses"
                    ' Only a null accountRef returns every customer address. An empty string is
                    ' not Nothing, so it goes to the filtered branch.
                    If drmMessage.accountRef Is Nothing Then
                        drpMessage.customerAddresses = Globals.Database.QueryRecords(Of AddressFunctions.SageAddress)(agConstants.CUSTOMER_ADDRESSES_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                    Else
                        ' The reference is right-padded to eight characters, then
                        ' VARIABLE_INDICATOR is appended and the result is matched with LIKE. For
                        ' example, "ABC" becomes "ABC" plus five spaces before the indicator. A
                        ' reference longer than eight characters is left unpadded.
                        Dim lstWhereClause As New List(Of WhereClause) From {
                            New WhereClause(StringTable.GetString(-54378178), drmMessage.accountRef.PadRight(8) & agConstants.VARIABLE_INDICATOR, CustomerFunctions.WhereClauseComparisonOperator.LIKE)
                        }
                        drpMessage.customerAddresses = Globals.Database.QueryRecords(Of AddressFunctions.SageAddress)(agConstants.CUSTOMER_ADDRESSES_VIEW, lstWhereClause, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                    End If
                Case "getSupplierAddresses"
                    If drmMessage.accountRef Is Nothing Then
                        drpMessage.supplierAddresses = Globals.Database.QueryRecords(Of AddressFunctions.SageAddress)(agConstants.SUPPLIER_ADDRESSES_VIEW, Nothing, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                    Else
                        ' This uses the same padded LIKE filter as the customer address branch.
                        Dim lstWhereClause As New List(Of WhereClause) From {
                            New WhereClause(StringTable.GetString(-54378178), drmMessage.accountRef.PadRight(8) & agConstants.VARIABLE_INDICATOR, CustomerFunctions.WhereClauseComparisonOperator.LIKE)
                        }
                        drpMessage.supplierAddresses = Globals.Database.QueryRecords(Of AddressFunctions.SageAddress)(agConstants.SUPPLIER_ADDRESSES_VIEW, lstWhereClause, StringTable.GetString(-54378178), StringTable.GetString(-54311067), Nothing)
                    End If
                Case "getInvoices"
                    ' listSize and listOffset select the page. GetActive on the result is copied
                    ' to moreDataAvailable so the client can decide whether to ask for the next
                    ' offset.
                    Dim grpInvoice = Globals.Database.QueryRecordsWithPaging(Of SalesInvoiceFunctions.Invoice)(StringTable.GetString(-54385316), Nothing, drmMessage.listSortBy, drmMessage.listOrderByDirection, drmMessage.listSize, drmMessage.listOffset, Nothing)
                    drpMessage.invoices = grpInvoice.GetItems()
                    drpMessage.moreDataAvailable = grpInvoice.GetActive()
                    If drmMessage.includeLineItems Then
                        ' One where clause is built with a placeholder of 0 and reused.
                        ' SetFilterValue swaps in each invoice number before that invoice's query,
                        ' so one line-item query runs per invoice, in sequence.
                        Dim lstWhereClause As New List(Of WhereClause) From {
                            New WhereClause(agConstants.CONST_ASHLINEITEMPARENTSAGETRANSACTIONNUMBER, 0, CustomerFunctions.WhereClauseComparisonOperator.EQUALS)
                        }
                        For Each aInvoice In drpMessage.invoices
                            lstWhereClause(0).SetFilterValue(aInvoice.INVOICE_NUMBER)
                            ' Line items use a fixed sort order with size and offset both passed
                            ' as 0, independent of the invoice paging options.
                            aInvoice.lineItems = Globals.Database.QueryRecordsWithPaging(Of LineItemFunctions.LineItem)(StringTable.GetString(-54385183), lstWhereClause, agConstants.FIXED_LINE_ITEM_SORT_ORDER, StringTable.GetString(-54311067), 0, 0, Nothing).GetItems()
                        Next
                    End If
                Case "getSalesOrders"
                    Dim grpSalesOrder = Globals.Database.QueryRecordsWithPaging(Of SalesOrderFunctions.SalesOrder)(StringTable.GetString(-54352623), Nothing, drmMessage.listSortBy, drmMessage.listOrderByDirection, drmMessage.listSize, drmMessage.listOffset, Nothing)
                    drpMessage.salesOrders = grpSalesOrder.GetItems()
                    drpMessage.moreDataAvailable = grpSalesOrder.GetActive()
                    If drmMessage.includeLineItems Then
                        ' This mirrors the invoice branch: one reused where clause, with each
                        ' order number set into it before its line-item query.
                        Dim lstWhereClause As New List(Of WhereClause) From {
                            New WhereClause(agConstants.CONST_ASHLINEITEMPARENTSAGETRANSACTIONNUMBER, 0, CustomerFunctions.WhereClauseComparisonOperator.EQUALS)
                        }
                        For Each aSalesOrder In drpMessage.salesOrders
                            lstWhereClause(0).SetFilterValue(aSalesOrder.ORDER_NUMBER)
                            aSalesOrder.lineItems = Globals.Database.QueryRecordsWithPaging(Of LineItemFunctions.LineItem)(StringTable.GetString(-54352605), lstWhereClause, agConstants.FIXED_LINE_ITEM_SORT_ORDER, StringTable.GetString(-54311067), 0, 0, Nothing).GetItems()
                        Next
                    End If
                Case "getStockCategoryDiscount"
                    ' objectName is the single query parameter. When no row matches, a default
                    ' JSON document is produced instead of an empty value.
                    Dim dasStockCategoryDiscounts As DataTable = Globals.Gateway.ExecuteQuery(agConstants.STOCK_CATEGORY_DISCOUNT_QUERY, New List(Of Object) From {drmMessage.objectName}, intCurrentMessageID)
                    ' For example, objectName 1 with no stored row gives a serialised
                    ' TransportStockCategoryDiscounts with an empty schedule list. Value 2 gives
                    ' TransportProductRestrictions with an empty role dictionary. Any other value
                    ' gives an empty JSON object.
                    If dasStockCategoryDiscounts.Rows.Count = 0 Then
                        ' The variable is declared As Object, so the property assignments below
                        ' are late-bound and resolved at run time.
                        Dim objObject As Object = Nothing
                        Select Case drmMessage.objectName
                            Case 1
                                objObject = New TransportStockCategoryDiscounts()
                                objObject.StockCategoryDiscountSchedule = New List(Of TransportCategoryDiscountSchedule)
                            Case 2
                                objObject = New TransportProductRestrictions()
                                objObject.productRestrictionRoles = New Dictionary(Of String, List(Of String))
                            Case Else
                                objObject = New Object
                        End Select
                        drpMessage.objectValue = JsonConvert.SerializeObject(objObject, DefaultOptions)
                    Else
                        ' Otherwise the first column of the first row is returned as stored, and
                        ' any further rows are ignored.
                        drpMessage.objectValue = dasStockCategoryDiscounts.Rows.Item(0).Item(0)
                    End If
                Case "getProjectStatuses"
                    DataLoadLoadASHStructure(StringTable.GetString(-54352224), intCurrentMessageID)
                    drpMessage.projectStatuses = ProjectStatus.getProjectStatuses(ZenneRo.Constants.ConnectionMode.CurrentME, False)
                Case "getCustomersForCustomerCentre"
                    drpMessage.ccCustomers = CreditControllerOperations.GetCcCustomers(drmMessage.includeCustomersWithOutstandingInvoices, drmMessage.includeCustomersWithNoOutstandingInvoices, intCurrentMessageID)
                Case "getASHQuerySplitData"
                    ' recordNumber is converted to text because GetRecord takes a string key here.
                    drpMessage.aSplitData = Globals.Database.GetRecord(Of SplitData)(StringTable.GetString(-54385020), CStr(drmMessage.recordNumber))
            End Select
        Catch ex As Exception
            drpMessage.operationSucceeded = False
            drpMessage.errorMessage = ex.Message
        End Try
        Return drpMessage
    End Function

    ''' <summary>
    ''' Registers an entity with the cache refresher the first time it is seen. For the customer and
    ''' product views it then makes sure the static list is filled from the cache. If the list is
    ''' still not loaded after the fetch, the file-change handler is called for that view and an
    ''' exception is thrown, which leaves the loaded flag false so a later call tries again. All
    ''' other entities are only registered.
    ''' </summary>
    Private Sub DataLoadLoadASHStructure(ByVal strDataEntity As String, ByVal intCurrentSecondaryMessageID As Integer)
        If Not blnDataLoadDataObjectsLoaded.Contains(strDataEntity) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Loading " & strDataEntity & " data via data adapter.", 58002, 58, intCurrentSecondaryMessageID)
            DataCacheRefresher.RegisterTable(strDataEntity, 1)
            ' The entity is added only after RegisterTable returns, so an exception there leaves
            ' the entity unregistered and it is tried again next time.
            blnDataLoadDataObjectsLoaded.Add(strDataEntity)
        End If
        Select Case strDataEntity
            Case agConstants.CUSTOMER_VIEW
                If CustomerFunctions.Customer.isCustomerListLoaded = False Then
                    CustomerFunctions.Customer.setCustomers(SageDataCache(Of List(Of CustomerFunctions.Customer)).Fetch(agConstants.CUSTOMER_VIEW), True, True)
                    If CustomerFunctions.Customer.isCustomerListLoaded = False Then
                        DataCacheRefresher.HandleFileChanged(agConstants.CUSTOMER_VIEW)
                        Throw New SageServiceException("Customer list failed to load.")
                    End If
                End If
            Case agConstants.PRODUCT_VIEW
                If ProductFunctions.ProductCode.isProductListLoaded = False Then
                    ProductFunctions.ProductCode.setProductCodes(SageDataCache(Of List(Of ProductFunctions.ProductCode)).Fetch(agConstants.PRODUCT_VIEW), True)
                    If ProductFunctions.ProductCode.isProductListLoaded = False Then
                        DataCacheRefresher.HandleFileChanged(agConstants.PRODUCT_VIEW)
                        Throw New SageServiceException("product list failed to load.")
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Handles data save requests.
    ''' </summary>
    Friend Function dataLoadDataSave(ByVal drmMessage As DataLoadFunctions.DataSaveRequestMessage, ByVal intCurrentMessageID As Integer, ByVal intCurrentSecondaryMessageID As Integer) As DataLoadFunctions.DataSaveResponseMessage
        ' Save requests follow the same pattern as loads: success by default, with the flag
        ' cleared and the exception message copied on failure.
        Dim drpMessage As New DataLoadFunctions.DataSaveResponseMessage()
        drpMessage.operationSucceeded = True

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Data save request recieved, " & drmMessage.command, 58003, 58, intCurrentMessageID)

        Try
            Select Case drmMessage.command
                Case "saveStockCategoryDiscount"
                    ' Existing rows for objectName are deleted before the new value is inserted,
                    ' which replaces the stored value. The delete and insert are separate calls,
                    ' so if the insert throws, the delete has already run.
                    Globals.Gateway.ExecuteBatch("DELETE FROM " & agConstants.STOCK_CATEGORY_DISCOUNT_VIEW & " WHERE " & agConstants.STOCK_CATEGORY_DISCOUNT_QUERY_WHERE_CLAUSE, New List(Of Object) From {drmMessage.objectName}, intCurrentMessageID, False)
                    Globals.Gateway.ExecuteBatch(agConstants.STOCK_CATEGORY_DISCOUNT_INSERT_CLAUSE, New List(Of Object) From {drmMessage.objectName, drmMessage.objectValue}, intCurrentMessageID, False)
            End Select
        Catch ex As Exception
            drpMessage.operationSucceeded = False
            drpMessage.message = ex.Message
        End Try

        Return drpMessage
    End Function
End Module

Module JsonSettings
    Friend commonCodeLibrary As AdvantageCommonCode.AdvantageCommonCodeLibrary

    ''' <summary>
    ''' These paths are computed once, when the module is first accessed.
    ''' </summary>
    Public programDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & StringTable.GetString(-54058635)
    Public programDataAltPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & StringTable.GetString(-54058657)
    Public executingFolder As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).Substring(6)
    Public documentsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & StringTable.GetString(-54058600) & Reflection.Assembly.GetExecutingAssembly().GetName().Name
    Public assemblyVersion As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
    Friend cachedText1 As String = String.Empty
    Friend cachedText2 As String = String.Empty
    Friend presetText1 As String = StringTable.GetString(-54058619)
    Friend presetText2 As String = StringTable.GetString(-54058528)

#Region "Advantage SQL licence constants"
    Friend currentLicence As Licence = Nothing
    Friend currentUser As User = Nothing
    Friend bailout As EventLogWriter.LogLevel = EventLogWriter.LogLevel.Verbose
    Friend fullDebug As Boolean = False
#End Region

    Friend ApplicationLogThreshold As EventLogWriter.LogLevel = EventLogWriter.LogLevel.Information
    Friend AlreadyLoggedStartupMessage As Boolean = False
    Friend ListeningLevel As Boolean = False
    Friend canGenerateLogs As Boolean = False

    ''' <summary>
    ''' These settings are used when dataLoadRequest serialises default objects: dates are written
    ''' as yyyy-MM-dd in local time, and null properties are left out.
    ''' </summary>
    Friend DefaultOptions As New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Local, .DateFormatString = "yyyy-MM-dd", .NullValueHandling = NullValueHandling.Ignore}

#Region "Threading fields"
    Private evtLog As EventLog
    Friend Function getEventLog() As EventLog
        Return evtLog
    End Function
    ''' <summary>
    ''' Synchronized on a module method locks on the module type, so concurrent setters are
    ''' serialised; the getter takes no lock.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> Friend Sub setEventLog(value As EventLog)
        evtLog = value
    End Sub
#End Region
End Module

''' <summary>
''' Lets only one process per company hold the named logging mutex at a time.
''' </summary>
Friend NotInheritable Class SingleInstanceLock
    ''' <summary>
    ''' The GUID is cached after its first computation. The company suffix comes from the company
    ''' that is current on that first call and is not rebuilt afterwards.
    ''' </summary>
    Private Shared strExecutingAssemblyGuid As String = Nothing

    Friend Shared Function getExecutingAssemblyGuid(intCurrentMessageID As Integer) As String
        If strExecutingAssemblyGuid Is Nothing Then
            ' This reads the first GuidAttribute on the executing assembly. If the assembly has
            ' none, indexing the empty array throws.
            strExecutingAssemblyGuid = CType(Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(GetType(Runtime.InteropServices.GuidAttribute), True)(0), Runtime.InteropServices.GuidAttribute).Value
            strExecutingAssemblyGuid &= CompanySettings.BuildKeySuffix(Globals.CurrentCompany.GetId())
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Executing GUID: " & strExecutingAssemblyGuid, 56000, 56, intCurrentMessageID)
        End If
        Return strExecutingAssemblyGuid
    End Function

    Friend Shared Function openMutex(intCurrentMessageID As Integer) As Threading.Mutex
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Mutex processing...", 56001, 56, intCurrentMessageID)
        Dim customLogMutex As Threading.Mutex
        Dim appGuid As String = getExecutingAssemblyGuid(intCurrentMessageID)
        ' In VB, comparing with String.Empty is also true for Nothing, so both cases end in the
        ' fatal exception.
        If appGuid = String.Empty Then
            Throw New AdvantageCommonCode.FatalException("Error getting GUID for SageBatchProgressLogMutex.")
        Else
            ' The Global\ prefix makes the mutex visible across all sessions on the machine. Two
            ' processes with the same GUID and company therefore contend for it even under
            ' different users.
            Dim customLogMutexName As String = "Global\SageBatchProcessLog-" & appGuid
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Logger Mutex Name: " & customLogMutexName, 56002, 56, intCurrentMessageID)
            customLogMutex = Nothing
            Try
                ' Passing False means the mutex is not owned at creation; ownership comes from
                ' WaitOne below.
                customLogMutex = New Threading.Mutex(False, customLogMutexName)
            Catch ex As IO.IOException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Error creating Mutex: " & ex.ToString, 56003, 56, intCurrentMessageID)
                Throw New AdvantageCommonCode.FatalException("Error creating Mutex")
            End Try
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Custom log mutex created.", 56004, 56, intCurrentMessageID)
            Try
                ' This waits up to 5000 ms. On timeout the handle is closed and a fatal exception
                ' stops the caller.
                If customLogMutex.WaitOne(5000, False) = False Then
                    customLogMutex.Close()
                    Throw New AdvantageCommonCode.FatalException("Another instance of the common logging code is running. This is process was given " & 5 & " to complete, and terminated.")
                End If
            Catch ex As Threading.AbandonedMutexException
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Error acquiering the Mutex ownership: " & ex.Message & ex.StackTrace, 0, 0, 0)
            End Try
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "Custom logging Mutex acquired.", 56005, 56, intCurrentMessageID)
            GC.Collect()
        End If
        ' The mutex is owned by the calling thread. The caller must keep the returned object alive
        ' and release it from that same thread.
        Return customLogMutex
    End Function
End Class
