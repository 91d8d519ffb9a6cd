' BORROWED, NOT THE PROJECT'S CODE: build shims for area-C (and one area-D) classes that the area-B files
' (record parsers, data cache) name while their own files (ProductFunctions.vb, LedgerDocumentFunctions.vb, ...)
' are still in NotCompilingYet. Each shell holds only the members area B uses, copied from those files
' where they declare them; methods whose bodies need area-C code throw NotImplementedException.
' Delete this file when the files named below compile.
Friend Module DocumentFileSync
    Friend Function AnyItemsMatch() As Boolean
        Throw New NotImplementedException()
    End Function
End Module
Partial Module LineItemFunctions
    <Serializable()> Public Class LineItem
        Inherits SageDataObject
        Friend Shared Function loadLineItemsForLedgerDocument(document As LedgerDocumentFunctions.LedgerDocument, connection As Object) As List(Of LineItem)
            Throw New NotImplementedException()
        End Function
        Public Overrides Function toCode() As String
            Return RecordNumber
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            ' This returns the RecordNumber of the base object unchanged.
            Return Me.RecordNumber
        End Function
        Public Property RecordNumber As UInt32
        Public Property documentType As LedgerDocumentFunctions.SageDocumentType
            Get
                ' Takes the parent's type only while this is None, then keeps it. A later change
                ' to the parent's type is not picked up.
                If _documentType = LedgerDocumentFunctions.SageDocumentType.None AndAlso parentDocument IsNot Nothing Then
                    _documentType = parentDocument.documentType
                End If
                Return _documentType
            End Get
            Set(Value As LedgerDocumentFunctions.SageDocumentType)
                _documentType = Value
            End Set
        End Property
        Public Property ADD_DISC_RATE As Decimal 'LITM LINE DISC
        Public Property BASE_FULL_NET As Decimal 'LITM FULL VALUE
        Public Property BASE_NET As Decimal 'LITM NET VALUE
        Public Property BASE_NETVALUE_DISCOUNT As Decimal 'LITM NET VALUE DISC
        Public Property BASE_TAX As Decimal 'LITM BASE TAX
        Public Property COMMENT_1 As String 'LITM COMMENT 1
            Get
                Return _comment1
            End Get
            Set(value As String)
                _comment1 = value
            End Set
        End Property
        Public Property COMMENT_2 As String 'LITM COMMENT 2
            Get
                Return _comment2
            End Get
            Set(value As String)
                _comment2 = value
            End Set
        End Property
        Public Property COST_CODE_ID As Integer 'LITM COST CODE UID
        Public Property DELIVERY_DATE As Date 'LITM DELIVERY DATE
        Public Property DEPT_NUMBER As Short 'LITM DEPARTMENT
        Public Property DESCRIPTION As String 'LITM DESCRIPTION
        Public Property DISCOUNT_AMOUNT As Decimal 'LITM DISC VALUE
        Public Property DISCOUNT_RATE As Decimal = 0.0 'LITM DISC RATE
        Public Property DUE_DATE As Date 'LITM DUE DATE
        Public Property EXT_ORDER_LINE_REF As Integer 'LITM EXT ORDER LINE REF
        Public Property EXT_ORDER_REF As String 'LITM EXT ORDER REF
        Public Property FULL_NET_AMOUNT As Decimal
        Public Property FUND_NUMBER as Integer
        Public Property INVOICE_NUMBER As Integer
        Public Property ITEM_NUMBER As Short
        Public Property ITEMID as Integer
        Public Property IS_NEGATIVE_LINE as UInt16
        Public Property JOB_REFERENCE As String
        Public Property NET_AMOUNT As Decimal
        Public Property NETVALUE_DISCOUNT as Decimal
        Public Property NETVALUE_DISCOUNT_ALLOCATED as Decimal
        Public Property NEXT_ITEM as Integer
        Public Property NOMINAL_CODE As String
        Public Property OFFSET as Integer
        Public Property PREV_ITEM as Integer
        Public Property PROJECT_ID as Integer
        Public Property QTY_ALLOCATED As Decimal
        Public Property QTY_DELIVERED As Decimal
        Public Property QTY_DESPATCH As Decimal
        Public Property QTY_INTRASTAT_CONFIRMED as Decimal
        Public Property QTY_INVOICED As Decimal
        Public Property QTY_ORDER As Decimal
        Public Property SERVICE_FILE As String
        Public Property SERVICE_FILE_SIZE as Integer
        Public Property SERVICE_FLAG as Byte
        Public Property SERVICE_ITEM_LINES as Integer
        Public Property STOCK_CODE As String
            Get
                Return _stockCode
            End Get
            Set(Value As String)
                _stockCode = Value
                ' Clears the cached product so setLineProductIfNecessary looks it up again for the
                ' new code.
                _lineProduct = Nothing
            End Set
        End Property
        Public Property TAX_AMOUNT As Decimal
        Public Property TAX_CODE As Short
        Public Property TAX_FLAG As Byte
        Public Property TAX_RATE As Decimal
        Public Property UNIT_OF_SALE As String
        Public Property UNIT_PRICE As Decimal
        Public Property serviceItemText As String
        Friend Shared Function getServiceItemText(serviceTextFileOffset As Integer) As String
            Throw New NotImplementedException()
        End Function
        Friend Property grossAmount As Decimal
        Friend Property existsInAccounts As Boolean
        Private _documentType As SageDocumentType = SageDocumentType.None
        Friend Property parentDocument As LedgerDocument = Nothing
        Private _comment1 As String 'LITM COMMENT 1
        Private _comment2 As String 'LITM COMMENT 2
        Private _stockCode As String
        Private _lineProduct As ProductFunctions.ProductCode 'LITM STOCK CODE
        Friend Shared Function isLineItemListLoaded(documentType As LedgerDocumentFunctions.SageDocumentType) As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setLineItems(ByVal documentType As SageDocumentType, ByVal newLineItems As List(Of LineItem))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getLineItems(documentType As LedgerDocumentFunctions.SageDocumentType, connectionMode As Constants.ConnectionMode, forceReload As Boolean) As List(Of LineItem)
            Throw New NotImplementedException()
        End Function
        Friend Shared Function loadBatchFromSageFile(ByVal nextRecordNumberToLoad As Integer, ByVal documentType As SageDocumentType) As SageDataBatch
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module ProductFunctions
    <Serializable()> Public Class ProductCode
        Inherits SageDataObject
        Public Overrides Function toCode() As String
            Return STOCK_CODE
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function
        Public Property STOCK_CODE As String
        Public Property RecordNumber As Integer
        Public Property ASSEMBLY_LEVEL As Short
        Public Property AVERAGE_COST_PRICE As Decimal
        Public Property CUSTOM_1 As String
        Public Property CUSTOM_2 As String
        Public Property CUSTOM_3 As String
        Public Property DEPT_NUMBER As Short
        Public Property DESCRIPTION As String
        Public Property INACTIVE_FLAG As Short
        Public Property ITEM_TYPE As String
        Public Property LINK_LEVEL As Short
        Public Property LAST_PURCHASE_PRICE As Decimal
        Public Property LOCATION As String
        Public Property NOMINAL_CODE As String
        Public Property PURCHASE_NOMINAL_CODE As String
        Public Property PURCHASE_REF As String
        Public Property QTY_ALLOCATED As Double
        Public Property QTY_IN_STOCK As Double
        Public Property QTY_ON_ORDER As Double
        Public Property SALES_PRICE As Double
        Public Property STOCK_CAT As Short
        Public Property SUPPLIER_PART_NUMBER As String
        Public Property TAX_CODE As Short
        Public Property UNIT_OF_SALE As String
        Public Property components As Dictionary(Of Integer, BomComponent) = Nothing
        Public Property isBom As Boolean = False
        Friend Sub addDiscountTable(tableCode As String)
            Throw New NotImplementedException()
        End Sub
        Friend Sub setDiscountBreak(tableCode As String,
                                    discountBreakLevel As Integer,
                                    discountQuantity As Double,
                                    discountRate As Double)
            Throw New NotImplementedException()
        End Sub
        Friend Property new_STOCK_CODE As String
        Friend Property new_DESCRIPTION As String
        Friend Property new_INACTIVE_FLAG As Short
        Friend Property fullyLoaded As Boolean = False
        Friend Shared Function isProductListLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setProductCodes(newProductCodes As List(Of ProductCode),
                                          fullyLoadedValueToSetForAll As Boolean)
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getProductCodes(sdoConnectionMode As ConnectionMode,
                                          forceReload As Boolean,
                                          includeSpecialProducts As Boolean,
                                          productLoadingMode As LoadingMode,
                                          includeInactive As Boolean,
                                          Optional restrict As Boolean = False,
                                          Optional allowedList As List(Of String) = Nothing) As List(Of ProductCode)
            Throw New NotImplementedException()
        End Function
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            Throw New NotImplementedException()
        End Function
        Friend Shared Function getSpecialProductsListWithHash() As List(Of SageDataObjectWithHash)
            Throw New NotImplementedException()
        End Function
    End Class
    <Serializable()> Public Class StockCategory
        Inherits SageDataObject
        Friend Overrides Function getRecordNumber() As Integer
            ' Categories carry no record number, so this always throws.
            Throw New NotImplementedException()
        End Function
        Public Overrides Function toCode() As String
            Return CStr(CInt(categoryNumber))
        End Function
        Public Property categoryNumber As Short
        Friend Shared Function isStockCategoryListLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setStockCategories(newStockCategories As List(Of StockCategory))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getStockCategories(sdoConnectionMode As ConnectionMode,
                                                  forceReload As Boolean) As List(Of StockCategory)
            Throw New NotImplementedException()
        End Function
    End Class
    Public Class BomComponent
        Public Sub New()
        End Sub
        Public Sub New(componentCode As String,
                       quantity As Decimal)
            Me.componentCode = componentCode
            Me.quantity = quantity
        End Sub
        Public Property componentCode As String
        Public Property quantity As Decimal
    End Class
End Module

Partial Module AddressFunctions
    <Serializable()> Public Class SageAddress
        Inherits SageDataObject
        Friend Overrides Function getRecordNumber() As Integer
            ' Addresses are not located by record number, so this always throws.
            Throw New System.NotImplementedException(StringTable.GetString(-54304218))
        End Function
        Public Overrides Function toCode() As String
            Return addressKey
        End Function
        Public Property addressKey As String
        Public Property sageAddressType As SageAddressTypes
        Public Property addressLine1 As String
        Public Property addressLine2 As String
        Public Property addressLine3 As String
        Public Property addressLine4 As String
        Public Property addressLine5 As String
        Public Property addressNumber As Integer
        Public Property addressType As Integer
        Public Property contact As String
        Public Property country As String
        Public Property description As String
        Public Property email As String
        Public Property fax As String
        Public Property name As String
        Public Property notes As String
        Public Property role As String
        Public Property telephone As String
        Public Property telephone2 As String
        Public Property fullyLoaded As Boolean
        Public Property customer As String
        Public Property taxCodeNumber As Integer
        Public Property taxCodeName As String
        Public Property vatNumber As String
        Public Property supplier As String
        Friend Shared Function isAddressListLoaded(addressType As SageAddressTypes) As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setAddresses(addressType As SageAddressTypes, newAddresses As List(Of SageAddress), fullyLoadedValueToSetForAll As Boolean)
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getAddresses(sageConnectionMode As Constants.ConnectionMode, addressType As SageAddressTypes, forceReload As Boolean, Optional accountRefFilter As String = Nothing) As List(Of SageAddress)
            Throw New NotImplementedException()
        End Function
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer, addressType As SageAddressTypes) As SageDataBatch
            Throw New NotImplementedException()
        End Function
    End Class
    Public Enum SageAddressTypes
        COMPANY
        CUSTOMER
        SUPPLIER
    End Enum
End Module

<Serializable()> Public Class SplitData
    Inherits SageDataObject
    Public Overrides Function toCode() As String
        Return recordNumber
    End Function
    Friend Overrides Function getRecordNumber() As Integer
        Return recordNumber
    End Function
    Public Property recordNumber() As Integer
    Friend Shared Function loadSingleRecordByDirectFileAccess(recordNumber As Integer) As SplitData
        Throw New NotImplementedException()
    End Function
    Public Property amountPaid() As Decimal
    Public Property transactionDate() As Date
    Public Property DELETED_FLAG As UInt16
    Public Property departmentCode() As UInt16
    Public Property details() As String
    Public Property extraRef() As String
    Friend Property FIRST_USAGE As Integer
    Public Property foreignNetAmount() As Decimal
    Public Property foreignTaxAmount() As Decimal
    Public Property foreignAmountPaid() As Decimal
    Public Property fundNumber() As Integer
    Public Property GIFT_AID As UInt16
    Public Property HEADER_NUMBER As Integer
    Public Property netAmount() As Decimal
    Friend Property LAST_USAGE As Integer
    Friend Property NO_OF_USAGE As Integer
    Public Property NOMINAL_CODE As String
    Public Property NEXT_NOMINAL As Integer
    Public Property NEXT_SPLIT As Integer
    Public Property PAID_FLAG As UInt16
    Public Property POSTED_DATE As Date
    Public Property PREV_NOMINAL As Integer
    Public Property PREV_SPLIT As Integer
    Friend Property PROJECT_ID As UInt16
    Public Property RECORD_MODIFY_DATE As Date
    Public Property taxAmount() As Decimal
    Public Property taxCode() As UInt16
    Public Property TRAN_NUMBER() As Integer
    Public Property typeAsSdoInteger() As Integer
    Public Property type() As String
    Public Property typeName() As String
    Public Property projectId() As Integer
    Public Property costCodeId() As Integer
    Public Property outstandingAmount() As Decimal
    Public Property foreignOutstandingAmount() As Decimal
    Friend Shared Function isSplitListLoaded() As Boolean
        Throw New NotImplementedException()
    End Function
    Friend Shared Sub setSplitData(newSplits As List(Of SplitData))
        Throw New NotImplementedException()
    End Sub
    Friend Shared Function getSplits(mode As ConnectionMode, forceReload As Boolean) As List(Of SplitData)
        Throw New NotImplementedException()
    End Function
    Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
        Throw New NotImplementedException()
    End Function
End Class
<Serializable()> Public Class ProjectStatus
    Inherits SageDataObject
    Friend Overrides Function getRecordNumber() As Integer
      Throw New NotImplementedException(StringTable.GetString(-54520698))
    End Function
    Public Overrides Function toCode() As String
      ' The id is converted to text implicitly, so id 7 gives "7".
      Return id
    End Function
    Public Property id As Integer
      Get
        Return _id
      End Get
      Set(value As Integer)
        _id = value
      End Set
    End Property
    Friend Shared Function getProjectStatusById(ByVal projectStatusIdToFind As Integer) As ProjectStatus
        Throw New NotImplementedException()
    End Function
    Public Property name As String
      Get
        Return _name
      End Get
      Set(value As String)
        _name = value
      End Set
    End Property
    Public Property reference As String
      Get
        Return _reference
      End Get
      Set(value As String)
        _reference = value
      End Set
    End Property
    Public Property allowPostings As Boolean
      Get
        Return _allowPostings
      End Get
      Set(value As Boolean)
        _allowPostings = value
      End Set
    End Property
    Dim _id As Integer
    Dim _name As String
    Dim _reference As String
    Dim _allowPostings As Boolean
    Friend Shared Function isProjectStatusListLoaded() As Boolean
        Throw New NotImplementedException()
    End Function
    Friend Shared Sub setProjectStatuses(newProjectStatuses As List(Of ProjectStatus))
        Throw New NotImplementedException()
    End Sub
    Friend Shared Function getProjectStatuses(mode As Constants.ConnectionMode, ByVal forceReload As Boolean) As List(Of ProjectStatus)
        Throw New NotImplementedException()
    End Function
End Class
<Serializable()> Public Class PriceList
    Inherits SageDataObject
    Public Overrides Function toCode() As String
        Return Chr(type).ToString & reference
    End Function
    Friend Overrides Function getRecordNumber() As Integer
        Return RecordNumber
    End Function
    Public Property reference As String
    Public Property RecordNumber As Integer
    Public Property currency As Short
    Public Property hasStaticPrices As Boolean
    Public Property name As String
    Public Property type As PriceFunctions.PriceListType
    Friend Shared Function arePriceListsLoaded() As Boolean
        Throw New NotImplementedException()
    End Function
    Friend Shared Sub setPriceLists(newPriceLists As List(Of PriceList))
        Throw New NotImplementedException()
    End Sub
    Friend Shared Function getPriceLists(mode As Constants.ConnectionMode, forceReload As Boolean) As List(Of PriceList)
        Throw New NotImplementedException()
    End Function
End Class
<Serializable()> Public Class Price
    Inherits SageDataObject
    Public Overrides Function toCode() As String
        Return Me.reference
    End Function
    Friend Overrides Function getRecordNumber() As Integer
        Return Me.RecordNumber
    End Function
    Public Property reference As String
    Public Property RecordNumber As Integer
    Public Property discountType As Price.DiscountAppType
    Public Property extRef As String
    Public Property rounderAdjustment As Decimal
    Public Property rounderDirection As PriceFunctions.RounderDirection
    Public Property rounderMethod As PriceFunctions.RounderMethod
    Public Property rounderMultipleOf As Decimal
    Public Property stockCode As String
    Public Property storedPrice As Decimal
    Public Property type As PriceFunctions.PriceListType
    Public Property value As Decimal
    Public Enum DiscountAppType
        FIXED
        STANDARD
        DECREASE_PERCENT
        DECREASE_VALUE
        MARKUP_COST
        MARKUP_VALUE
        MARKUP_SALES
    End Enum
    Friend Shared Function arePricesLoaded() As Boolean
        Throw New NotImplementedException()
    End Function
    Friend Shared Sub setPrices(ByVal newPrices As List(Of Price), ByVal fullyLoadedValueToSetForAll As Boolean)
        Throw New NotImplementedException()
    End Sub
    Friend Shared Function getPrices(
                            ByVal connectionMode As Constants.ConnectionMode,
                            ByVal loadingMode As Constants.LoadingMode,
                            ByVal forceReload As Boolean) As List(Of Price)
        Throw New NotImplementedException()
    End Function
End Class
<Serializable()> Public Class ProjectTransaction
    Inherits SageDataObject
    Public Overrides Function toCode() As String
      ' The code of a transaction is its TransactionID as text.
      Return TransactionID.ToString
    End Function
    Friend Overrides Function getRecordNumber() As Integer
      Return Me.recordNumber
    End Function
    Public Property TransactionID As Integer
    Public Property recordNumber As Integer
    Public Property AuditTrailID As Integer
    Public Property StockTranID As Integer
    Public Property CostCode As Integer
    Public Property transactionDate As DateTime
    Public Property Project As Integer
    Friend Shared Function GetAllTransactions() As List(Of ProjectTransaction)
        Throw New NotImplementedException()
    End Function
    Friend Shared Function BuildBatch(ByVal databaseVersion As Integer) As SageDataBatch
        Throw New NotImplementedException()
    End Function
End Class
<Serializable()> Public Class SplitDetails
    Inherits SageDataObject
    Friend Overrides Function getRecordNumber() As Integer
        Throw New NotImplementedException
    End Function
    Public Overrides Function toCode() As String
        ' All postings built from one split share the same TRAN_NUMBER, so they also share this
        ' code.
        Return TRAN_NUMBER
    End Function
    Public Property TRAN_NUMBER As Integer
    Public Shared Function createSplitDetails(aSplitData As SplitData, theCompanyId As Integer, forceSavingOfBankTransactionsUntilHeaderDataIsLoaded As Boolean) As List(Of SplitDetails)
        Throw New NotImplementedException()
    End Function
    Public Property HEADER_NUMBER As Integer
    Public Property NOMINAL_CODE_AS_INTEGER As Integer
    Public Property tranDateMonth As Short
    Public Property tranDateYear As Short
    Public Property tranFinYear As Short
    Public Property AMOUNT As Decimal
    Public Property postFinYear As Short
    Public Property postDateMonth As Short
    Public Property postDateYear As Short
End Class
Public Class ReportDataException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
Public Class WhereClause
    Friend Sub New(field As String, value As Object, Optional comparisonOperator As ZenneRo.CustomerFunctions.WhereClauseComparisonOperator = ZenneRo.CustomerFunctions.WhereClauseComparisonOperator.EQUALS)
    End Sub
    Friend Function GetFieldName() As String
        Throw New NotImplementedException()
    End Function
    Friend Function GetComparisonOperator() As ZenneRo.CustomerFunctions.WhereClauseComparisonOperator
        Throw New NotImplementedException()
    End Function
    Friend Sub SetFilterValue(value As Object)
        Throw New NotImplementedException()
    End Sub
    Friend Function GetFilterValue() As Object
        Throw New NotImplementedException()
    End Function
End Class

Partial Module ProjectFunctions
    <Serializable()> Public Class Project
        Inherits SageDataObject
        Friend Overrides Function getRecordNumber() As Integer
            Throw New NotImplementedException()
        End Function
        Public Overrides Function toCode() As String
            ' ProjectID converts implicitly to text, so 42 returns "42".
            Return ProjectID
        End Function
        Public Property ProjectID As Integer
        Public Property Reference As String
        Public Property Name As String
        Public Property CustomerReference As String
        Public Property Description As String
        Public Property OrderNumber As String
        Public Property StartDate As DateTime
        Public Property EndDate As DateTime
        Public Property ActualCost As Decimal
        Public Property CommittedCost As Decimal
        Public Property TotalBudget As Decimal
        Public Property BilledNet As Decimal
        Public Property BilledVAT As Decimal
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property Address3 As String
        Public Property Address4 As String
        Public Property Address5 As String
        Public Property Contact As String
        Public Property StatusName As String
        Public Property StatusReference As String
        Public Property StatusPostings As Boolean
        Friend Shared Function isProjectListLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setProjects(ByVal newProjects As List(Of Project))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getProjects(connectionMode As Constants.ConnectionMode, forceReload As Boolean, includeDummyProject As Boolean, Optional restrict As Boolean = False, Optional allowedList As List(Of String) = Nothing, Optional dataRestrictionRules As Object = Nothing) As List(Of Project)
            Throw New NotImplementedException()
        End Function
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            Throw New NotImplementedException()
        End Function
    End Class
    Public Class ProjectCostAnalysis
        Public Property projectId As Integer
        Public Property actuals As List(Of ProjectActualCostOrRevenue)
        Public Property actualCosts As Decimal
        Friend Property mayBeOutOfDate As Boolean = False
        Public Property committed As List(Of ProjectFutureCost)
        Public Property committedCosts As Decimal
        Public Property revenueItems As List(Of ProjectActualCostOrRevenue)
        Public Property revenue As Decimal
    End Class
    Public Class ProjectActualCostOrRevenue
        Public Property tranDate As DateTime
        Public Property tranNumber As Integer
        Public Property projTranNumber As Integer
        Public Property netAmount As Decimal
        Public Property tranType As String
        Public Property departmentNumber As Short
        Public Property details As String
        Public Property costCodeRef As String
        Public Property accountRef As String
        Public Property reference As String
        Public Property quantity As Object
    End Class
    Public Class ProjectFutureCost
        Public Property orderDate As DateTime
        Public Property costCodeId As Integer
        Public Property productCode As String
        Public Property orderNumber As Integer
        Public Property orderRef As String
        Public Property QTY_ORDER As Decimal
        Public Property QTY_INVOICED As Decimal
        Public Property UNIT_PRICE As Decimal
        Public Property DISCOUNT_AMOUNT As Decimal
        Public Property DESCRIPTION As String
        Public Property DEPT_NUMBER As String
    End Class
End Module

Partial Module NominalFunctions
    <Serializable()> Public Class NominalCode
        Inherits SageDataObject
        Public Overrides Function toCode() As String
        
            Return ACCOUNT_REF
        
        End Function
        Friend Overrides Function getRecordNumber() As Integer
        
            Return RecordNumber
        
        End Function
        Public Property ACCOUNT_REF As String
        Public Property RecordNumber As Integer
        Public Property PRIOR_YR2_MTH11 As Decimal
        Public Property PRIOR_YR2_MTH12 As Decimal
        Public Property PRIOR_YR3_MTH1 As Decimal
        Public Property PRIOR_YR3_MTH2 As Decimal
        Public Property PRIOR_YR3_MTH3 As Decimal
        Public Property PRIOR_YR3_MTH4 As Decimal
        Public Property PRIOR_YR3_MTH5 As Decimal
        Public Property PRIOR_YR3_MTH6 As Decimal
        Public Property PRIOR_YR3_MTH7 As Decimal
        Public Property PRIOR_YR3_MTH8 As Decimal
        Public Property PRIOR_YR3_MTH9 As Decimal
        Public Property PRIOR_YR3_MTH10 As Decimal
        Public Property PRIOR_YR3_MTH11 As Decimal
        Public Property PRIOR_YR3_MTH12 As Decimal
        Public Property PRIOR_YR4_MTH1 As Decimal
        Public Property PRIOR_YR4_MTH2 As Decimal
        Public Property PRIOR_YR4_MTH3 As Decimal
        Public Property PRIOR_YR4_MTH4 As Decimal
        Public Property PRIOR_YR4_MTH5 As Decimal
        Public Property PRIOR_YR4_MTH6 As Decimal
        Public Property PRIOR_YR4_MTH7 As Decimal
        Public Property PRIOR_YR4_MTH8 As Decimal
        Public Property PRIOR_YR4_MTH9 As Decimal
        Public Property PRIOR_YR4_MTH10 As Decimal
        Public Property PRIOR_YR4_MTH11 As Decimal
        Public Property PRIOR_YR4_MTH12 As Decimal
        Public Property PRIOR_YR5_MTH1 As Decimal
        Public Property PRIOR_YR5_MTH2 As Decimal
        Public Property PRIOR_YR5_MTH3 As Decimal
        Public Property PRIOR_YR5_MTH4 As Decimal
        Public Property PRIOR_YR5_MTH5 As Decimal
        Public Property PRIOR_YR5_MTH6 As Decimal
        Public Property PRIOR_YR5_MTH7 As Decimal
        Public Property PRIOR_YR5_MTH8 As Decimal
        Public Property PRIOR_YR5_MTH9 As Decimal
        Public Property PRIOR_YR5_MTH10 As Decimal
        Public Property PRIOR_YR5_MTH11 As Decimal
        Public Property PRIOR_YR5_MTH12 As Decimal
        Public Property BUDGET_MTH1 As Decimal
        Public Property BUDGET_MTH2 As Decimal
        Public Property BUDGET_MTH3 As Decimal
        Public Property BUDGET_MTH4 As Decimal
        Public Property BUDGET_MTH5 As Decimal
        Public Property BUDGET_MTH6 As Decimal
        Public Property BUDGET_MTH7 As Decimal
        Public Property BUDGET_MTH8 As Decimal
        Public Property BUDGET_MTH9 As Decimal
        Public Property BUDGET_MTH10 As Decimal
        Public Property BUDGET_MTH11 As Decimal
        Public Property BUDGET_MTH12 As Decimal
        Public Property FIRST_SPLIT As Integer
        Public Property LAST_SPLIT As Integer
        Public Property NAME As String
        Public Property INACTIVE_FLAG As Short
        Public Property ACCOUNT_TYPE As NominalAccountType
        Public Property bankRecord As BankFunctions.BankCode = Nothing
        Friend Property new_ACCOUNT_REF As String
        Friend Property new_NAME As String
        Friend Property new_INACTIVE_FLAG As Short
        Public Property BALANCE As Decimal
        Public Property BALANCE_BF As Decimal
        Public Property BALANCE_MTH1 As Decimal
        Public Property BALANCE_MTH2 As Decimal
        Public Property BALANCE_MTH3 As Decimal
        Public Property BALANCE_MTH4 As Decimal
        Public Property BALANCE_MTH5 As Decimal
        Public Property BALANCE_MTH6 As Decimal
        Public Property BALANCE_MTH7 As Decimal
        Public Property BALANCE_MTH8 As Decimal
        Public Property BALANCE_MTH9 As Decimal
        Public Property BALANCE_MTH10 As Decimal
        Public Property BALANCE_MTH11 As Decimal
        Public Property BALANCE_MTH12 As Decimal
        Public Property BALANCE_FUTURE As Decimal
        Public Property CREDIT_BF As Decimal
        Public Property CREDIT_MTH1 As Decimal
        Public Property CREDIT_MTH2 As Decimal
        Public Property CREDIT_MTH3 As Decimal
        Public Property CREDIT_MTH4 As Decimal
        Public Property CREDIT_MTH5 As Decimal
        Public Property CREDIT_MTH6 As Decimal
        Public Property CREDIT_MTH7 As Decimal
        Public Property CREDIT_MTH8 As Decimal
        Public Property CREDIT_MTH9 As Decimal
        Public Property CREDIT_MTH10 As Decimal
        Public Property CREDIT_MTH11 As Decimal
        Public Property CREDIT_MTH12 As Decimal
        Public Property CREDIT_FUTURE As Decimal
        Public Property DEBIT_BF As Decimal
        Public Property DEBIT_MTH1 As Decimal
        Public Property DEBIT_MTH2 As Decimal
        Public Property DEBIT_MTH3 As Decimal
        Public Property DEBIT_MTH4 As Decimal
        Public Property DEBIT_MTH5 As Decimal
        Public Property DEBIT_MTH6 As Decimal
        Public Property DEBIT_MTH7 As Decimal
        Public Property DEBIT_MTH8 As Decimal
        Public Property DEBIT_MTH9 As Decimal
        Public Property DEBIT_MTH10 As Decimal
        Public Property DEBIT_MTH11 As Decimal
        Public Property DEBIT_MTH12 As Decimal
        Public Property DEBIT_FUTURE As Decimal
        Friend Property NO_OF_SPLIT As Integer
        Public Property PRIOR_YR_MTH1 As Decimal
        Public Property PRIOR_YR_MTH2 As Decimal
        Public Property PRIOR_YR_MTH3 As Decimal
        Public Property PRIOR_YR_MTH4 As Decimal
        Public Property PRIOR_YR_MTH5 As Decimal
        Public Property PRIOR_YR_MTH6 As Decimal
        Public Property PRIOR_YR_MTH7 As Decimal
        Public Property PRIOR_YR_MTH8 As Decimal
        Public Property PRIOR_YR_MTH9 As Decimal
        Public Property PRIOR_YR_MTH10 As Decimal
        Public Property PRIOR_YR_MTH11 As Decimal
        Public Property PRIOR_YR_MTH12 As Decimal
        Public Property PRIOR_YR2_MTH1 As Decimal
        Public Property PRIOR_YR2_MTH2 As Decimal
        Public Property PRIOR_YR2_MTH3 As Decimal
        Public Property PRIOR_YR2_MTH4 As Decimal
        Public Property PRIOR_YR2_MTH5 As Decimal
        Public Property PRIOR_YR2_MTH6 As Decimal
        Public Property PRIOR_YR2_MTH7 As Decimal
        Public Property PRIOR_YR2_MTH8 As Decimal
        Public Property PRIOR_YR2_MTH9 As Decimal
        Public Property PRIOR_YR2_MTH10 As Decimal
        Friend Shared Function isNominalListLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setNominalCodes(newNominalCodes As List(Of NominalCode))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getNominalCodes(connectionMode As Constants.ConnectionMode, _
                                        forceReload As Boolean, _
                                        Optional restrict As Boolean = False, _
                                        Optional allowedList As List(Of String) = Nothing _
                                        ) As List(Of NominalCode)
            Throw New NotImplementedException()
        End Function
    End Class
    Public Enum NominalAccountType
        sdoTypeNormal = 1 ' Type of nominal account.
        sdoTypeBank = 2 ' Type of nominal account.
        sdoTypeControl = 4 ' Type of nominal account.
    End Enum
End Module

Partial Module DepartmentFunctions
    <Serializable()> Public Class DepartmentCode
        Inherits SageDataObject
        Public Overrides Function toCode() As String
            Return DEPT_REF
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function
        Public Property DEPT_REF As String
        Public Property RecordNumber As Integer
        Friend Property new_DEPT_REF As String
        Public Property NAME As String
        Friend Shared Function isDepartmentListLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setDepartmentCodes(newDepartmentCodes As List(Of DepartmentCode))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getDepartmentCodes(connectionMode As Constants.ConnectionMode, forceReload As Boolean, includeBlankDepartmentNames As Boolean, Optional restrict As Boolean = False, Optional allowedList As List(Of String) = Nothing) As List(Of DepartmentCode)
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module CurrencyFunctions
    <Serializable()> Public Class Currency
        Inherits SageDataObject
        Public Overrides Function toCode() As String
            ' The id is returned as its string form.
            Return id
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function
        Public Property id As Integer
        Public Property RecordNumber As Integer
        Public Property CODE As String
        Public Property EXCHANGE_RATE As Decimal
        Public Property NAME As String
        Public Property SYMBOL As String
        Friend Shared Function isCurrencyDataLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setCurrencies(newCurrencies As List(Of Currency))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getCurrencies(connectionMode As Constants.ConnectionMode, forceReload As Boolean) As List(Of Currency)
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module CostCodeFunctions
    <Serializable()> Public Class CostCode
        Inherits SageDataObject
        Friend Overrides Function getRecordNumber() As Integer
        
            ' This always throws. Cost codes are identified by CostCodeID through toCode.
            Throw New NotImplementedException("Invalid code path attempted")
        
        End Function
        Public Overrides Function toCode() As String
            toCode = CStr(CostCodeID)
        End Function
        Public Property CostCodeID As Integer
        Public Property Reference As String
        Public Property Description As String
        Friend Shared Function isCostCodeListLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setCostCodes(newCostCodes As List(Of CostCode))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getCostCodes(mode As Constants.ConnectionMode, forceReload As Boolean, includeDummyCostCode As Boolean, Optional restrict As Boolean = False, Optional allowedList As List(Of String) = Nothing) As List(Of CostCode)
            Throw New NotImplementedException()
        End Function
        Friend Shared Function getCostCodeFromList(costCodeRefToFind As Integer, includeDummyCostCode As Boolean) As CostCode
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module CharityFundFunctions
    <Serializable()> Public Class CharityFund
        Inherits SageDataObject
        Public Overrides Function toCode() As String
            Return FUNDID
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            Return recordNumber
        End Function
        Public Property FUNDID As Integer
        Public Property recordNumber As Integer
        Public Property FUNDTYPE As Integer
        Public Property DESCRIPTION As String
        Public Property CONTACT As String
        Public Property HELDBY As String
        Public Property NOMINAL As String
        Public Property BALANCE As Decimal
        Public Property OPENING_BALANCE As Decimal
        Friend Shared Function isCharityFundListLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setCharityFunds(newCharityFunds As List(Of CharityFund))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            Throw New NotImplementedException()
        End Function
        Friend Shared Function getCharityFunds(connectionMode As Constants.ConnectionMode, forceReload As Boolean, includeDummyCharityFund As Boolean, Optional restrict As Boolean = False, Optional allowedList As List(Of String) = Nothing) As List(Of CharityFund)
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module StockUpdateFunctions
    <Serializable()> Public Class StockTransaction
        Inherits SageDataObject
        Public Overrides Function toCode() As String
            ' The Integer record number is converted implicitly to its text, for example 42
            ' becomes "42".
            Return (Me.recordNumber)
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            getRecordNumber = Me.recordNumber
        End Function
        Property recordNumber As Integer
        Property ARTEFACT_TYPE As Short
        Property COST_PRICE As Decimal
        Property [DATE] As Date
        Property DETAILS As String
        Property DISCOUNT_COST_PRICE As Decimal
        Property GDN_NUMBER As Integer
        Property GRN_NUMBER As Integer
        Property ISP_REFERENCE As Integer
        Property NEXT_ITEM As Integer
        Property PREV_ITEM As Integer
        Property QTY_USED As Decimal
        Property QUANTITY As Decimal
        Property REFERENCE As String
        Property SALES_PRICE As Decimal
        Property STOCK_CODE As String
        Property [TYPE] As Byte
        Property costCodeId As Integer
        Property projectId As Integer
        Friend Shared Function isStockTransactionListLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setStockTransaction(ByVal newStockTransactions As List(Of StockTransaction))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getStockTransactions(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean) As List(Of StockTransaction)
            Throw New NotImplementedException()
        End Function
        Friend Shared Function loadBatchFromSageFile(ByVal nextRecordNumberToLoad As Integer) As SageDataBatch
            Throw New NotImplementedException()
        End Function
        Friend Function typeAsString() As String
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module PurchaseOrderFunctions
    <Serializable()> Public Class PurchaseOrder
        Inherits LedgerDocumentFunctions.LedgerDocument
        Public Overrides Function Clone() As Object
            Throw New NotImplementedException()
        End Function
        Public Overrides Function toCode() As String
            Throw New NotImplementedException()
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            Throw New NotImplementedException()
        End Function
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            Throw New NotImplementedException()
        End Function
        Friend Shared Function getPurchaseOrders(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean, ByVal loadingMode As Constants.LoadingMode) As List(Of PurchaseOrder)
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module FinancialBudgetFunctions
    <Serializable()> Public Class FinancialBudget
        Inherits SageDataObject
        Friend Overrides Function getRecordNumber() As Integer
            Throw New NotImplementedException("Not implemented.")
        End Function
        Public Overrides Function toCode() As String
            Throw New NotImplementedException()
        End Function
        Public Property DepartmentID As Integer
        Public Property NominalRefn As String
        Public Property NomCategory As Short
        Public Property Period As Short
        Public Property PersistedActual As Decimal
        Public Property PersistedBudget As Decimal
        Public Property Year As Short
        Public Property Actual As Decimal
        Public Property Budget As Decimal
        Friend Shared Function isFinancialBudgetListLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setFinancialBudgets(newFinancialBudgets As List(Of FinancialBudget))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getFinancialBudgets(connectionMode As Constants.ConnectionMode, forceReload As Boolean) As List(Of FinancialBudget)
            Throw New NotImplementedException()
        End Function
        Friend Shared Function loadBatchFromSageFile(ByVal nextRecordNumberToLoad As Integer) As SageDataBatch
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module CountryFunctions
    <Serializable()> Public Class Country
        Inherits SageDataObject
        Public Overrides Function toCode() As String
            Return COUNTRY_CODE
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function
        Property COUNTRY_CODE As String
        Property RecordNumber As Integer
        Property COUNTRY_NAME As String
        Property EU_MEMBER As Short
        Property VAT_FORMAT As String
        Friend Shared Function getCountries(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean) As List(Of Country)
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module ChartOfAccountsFunctions
    <Serializable()> Public Class ChartData
        Inherits SageDataObject
        Public Overrides Function toCode() As String
            Return CHART_NAME
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            Return recordNumber
        End Function
        Public Property CHART_NAME As String
        Public Property recordNumber As Integer
        Public Property NAME_CAPITAL_RESERVES As String
        Public Property NAME_CURRENT_ASSETS As String
        Public Property NAME_CURRENT_LIABILITIES As String
        Public Property NAME_EXPENSE As String
        Public Property NAME_FIXED_ASSETS As String
        Public Property NAME_LONG_TERM_LIABILITIES As String
        Public Property NAME_OVERHEADS As String
        Public Property NAME_PURCHASE As String
        Public Property NAME_SALES As String
        Public Property NAME_TAXATION As String
        Public Property SALES_INDEX As Byte
        Public Property CAPITAL_RESERVES_INDEX As Byte
        Public Property CURRENT_ASSETS_INDEX As Byte
        Public Property CURRENT_LIABILITIES_INDEX As Byte
        Public Property EXPENSE_INDEX As Byte
        Public Property FIXED_ASSETS_INDEX As Byte
        Public Property LONG_TERM_LIABILITIES_INDEX As Byte
        Public Property OVERHEADS_INDEX As Byte
        Public Property PURCHASE_INDEX As Byte
        Public Property RECORD_CREATE_DATE As Date
        Public Property RECORD_DELETED As Short
        Public Property RECORD_MODIFY_DATE As Date
        Friend Shared Function isChartListLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setCharts(ByVal newCharts As List(Of ChartData))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getCharts(ByVal connectionMode As Constants.ConnectionMode,
                                 ByVal forceReload As Boolean) As List(Of ChartData)
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module CategoryFunctions
    <Serializable()> Public Class Category
        Inherits SageDataObject
        Public Overrides Function toCode() As String
            Return coaNumber & "-" & recordNumber
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            Return recordNumber
        End Function
        Public Property coaNumber As Short
        Public Property recordNumber As Integer
        Public Property HIGH As Integer
        Public Property LOW As Integer
        Public Property NAME As String
        Friend Shared Function areCategoriesLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setCategories(ByVal newCharts As List(Of Category))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getCategories(ByVal connectionMode As Constants.ConnectionMode, ByVal forceReload As Boolean) As List(Of Category)
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module BankFunctions
    <Serializable()> Public Class BankCode
        Inherits SageDataObject
        Public Overrides Function toCode() As String
            Return ACCOUNT_REF
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function
        Public Property ACCOUNT_REF As String
        Public Property RecordNumber As Integer
        Friend Shared Function findByAccountRef(accountRefToFind As String,
                                                Optional connectionMode As Constants.ConnectionMode = Constants.ConnectionMode.odbc,
                                                Optional forceReload As Boolean = False) As BankCode
            Throw New NotImplementedException()
        End Function
        Public Property ACCOUNT_TYPE As Integer
        Public Property CURRENCY As Integer
        Friend Property FOREIGN_BALANCE As Decimal
        Public Property NAME As String
        Friend Property FIRST_SPLIT As Integer
        Friend Property LAST_SPLIT As Integer
        Friend Property NO_OF_SPLIT As Integer
        Friend Property NO_OF_TRAN As Integer
        Friend Shared Function isDataLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setBankCodes(newBankCodes As List(Of BankCode))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getBankCodes(connectionMode As Constants.ConnectionMode, forceReload As Boolean) As List(Of BankCode)
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module TaxFunctions
    <Serializable()> Public Class TaxCode
        Inherits SageDataObject
        Friend Overrides Function getRecordNumber() As Integer
            Throw New NotImplementedException()
        End Function
        Public Overrides Function toCode() As String
            Return CStr(taxRateNumber)
        End Function
        Public Property taxRateNumber() As Integer = 0
        Public Property IN_USE() As Boolean = False
        Public Property DESCRIPTION() As String = String.Empty
        Public Property RATE() As Decimal = 0.0
        Friend Shared Sub setTaxCodes(ByVal newTaxCodes As List(Of TaxCode))
            Throw New NotImplementedException()
        End Sub
        Friend Shared Function getTaxCodeFromList(ByVal taxRateNumberToFind As String) As TaxCode
            Throw New NotImplementedException()
        End Function
        Friend Shared Function isTaxCodeListLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Function getTaxCodes(ByVal connectionMode As Constants.ConnectionMode,
                                           ByVal forceReload As Boolean) As List(Of TaxCode)
            Throw New NotImplementedException()
        End Function
    End Class
    <Serializable()> Public Class ControlData
        Inherits SageDataObject
        Public Overrides Function toCode() As String
            Throw New NotImplementedException()
        End Function
        Friend Overrides Function getRecordNumber() As Integer
            Throw New NotImplementedException()
        End Function
        Friend Shared Sub setControlData(ByVal newControlData As ControlData)
            Throw New NotImplementedException()
        End Sub
        Public Property ACCRUALS_NO() As Integer
        Public Property BADDEBTS_NO() As Integer
        Public Property CREDITORS_NO() As Integer
        Public Property DEBTORS_NO() As Integer
        Public Property DEFBANK_NO() As Integer
        Public Property DEFFINANCE_NO() As Integer
        Public Property DEFREVALUE_NO() As Integer
        Public Property DEFSALES_NO() As Integer
        Public Property LAST_GRN() As Integer
        Public Property MANUALADJUSTMENTS_NO() As Integer
        Public Property MISPOSTINGS_NO() As Integer
        Public Property PDISCOUNT_NO() As Integer
        Public Property PLYEARAC_NO() As Integer
        Public Property PREPAYMENTS_NO() As Integer
        Public Property PTAX_NO() As Integer
        Public Property SDISCOUNT_NO() As Integer
        Public Property STAX_NO() As Integer
        Public Property SUSPENSE_NO() As Integer
        Public Property VATLIABILITY_NO() As Integer
        Friend Shared Function isControlDataLoaded() As Boolean
            Throw New NotImplementedException()
        End Function
        Friend Shared Function getControlData(ByVal connectionMode As Constants.ConnectionMode,
                                ByVal forceReload As Boolean) As ControlData
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module LedgerDocumentFunctions
    <Serializable()> Public MustInherit Class LedgerDocument
        Inherits SageDataObject
        Implements ICloneable
        Protected Sub cloneSharedProperties(instanceToClone As LedgerDocument)
        End Sub
        Public MustOverride Function Clone() As Object Implements ICloneable.Clone
        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function
        Public Property ACCOUNT_REF As String
        Public Property ADDRESS_1 As String
        Public Property ADDRESS_2 As String
        Public Property ADDRESS_3 As String
        Public Property ADDRESS_4 As String
        Public Property ADDRESS_5 As String
        Public Property AMOUNT_PREPAID As Decimal
        Public Property ANALYSIS_1 As String
        Public Property ANALYSIS_2 As String
        Public Property ANALYSIS_3 As String
        Public Property BANK_CODE As String
        Public Property BASE_AMOUNT_PAID As Decimal
        Public Property BASE_CARR_NET As Decimal
        Public Property BASE_CARR_TAX As Decimal
        Public Property BASE_NETVALUE_DISCOUNT As Decimal
        Public Property BASE_SETT_DISC_RATE As Decimal
        Public Property BASE_TOT_NET As Decimal
        Public Property BASE_TOT_TAX As Decimal
        Public Property CARR_DEPT_NUMBER As Short
        Public Property CARR_NET As Decimal
        Public Property CARR_NOM_CODE As String
        Public Property CARR_TAX As Decimal
        Public Property CARR_TAX_CODE As Short
        Public Property CONTACT_NAME As String
        Public Property CURRENCYID As Short
        Public Property CUST_DISC_RATE As Decimal
        Public Property CUST_ORDER_NUMBER As String
        Public Property CUST_TEL_NUMBER As String
        Public Property DELETED_FLAG As Short
        Public Property DELIVERY_DATE As DateTime
        Public Property DELIVERY_NAME As String
        Public Property DEL_ADDRESS_1 As String
        Public Property DEL_ADDRESS_2 As String
        Public Property DEL_ADDRESS_3 As String
        Public Property DEL_ADDRESS_4 As String
        Public Property DEL_ADDRESS_5 As String
        Public Property DISCOUNT_COMMENT1 As String
        Public Property DISCOUNT_COMMENT2 As String
        Public Property DISCOUNT_TYPE As Short
        Public Property DUE_DATE As DateTime
        Public Property DUNS_NUMBER As String
        Public Property EURO_GROSS As Decimal
        Public Property EURO_RATE As Decimal
        Public Property EXTERNAL_USAGE As Integer
        Public Property FIRST_ITEM As Integer
        Public Property FOREIGN_GROSS As Decimal
        Public Property FOREIGN_RATE As Decimal = 1
        Public Property GDN_NUMBER As Integer
        Public Property GLOBAL_DEPT_NUMBER As Integer
        Public Property INTRASTAT_STATUS As Short
        Public Property INVOICE_DATE As DateTime
        Public Property INVOICE_NUMBER As String
        Public Property INVOICE_NUMBER_FOR_INVOICES As Integer
        Public Property INVOICE_TYPE_CODE As Short
        Public Property ITEMS_NET As Decimal
        Public Property ITEMS_TAX As Decimal
        Public Property LAST_NETVALUE_DISCOUNT As Decimal
        Public Property NAME As String
        Public Property NETVALUE_DESCRIPTION As String
        Public Property NETVALUE_DISCOUNT As Decimal
        Public Property NETVALUE_DISCOUNT_PERCENT As Decimal
        Public Property NOTES_1 As String
        Public Property NOTES_2 As String
        Public Property NOTES_3 As String
        Public Property ORDER_DATE As DateTime
        Public Property ORDER_NUMBER As String
        Public Property ORDER_TYPE As Short
        Public Property PAYMENT_DUE_DATE As DateTime
        Public Property PAYMENT_REF As String
        Public Property PAYMENT_TAX_CODE As Short
        Public Property PAYMENT_TYPE As Integer
        Public Property POSTED_CODE As Byte
        Public Property PRINTED_CODE As Byte
        Public Property QUOTE_EXPIRY As DateTime
        Public Property QUOTE_STATUS As Short
        Public Property RECORD_CREATE_DATE As DateTime
        Public Property RECORD_MODIFY_DATE As DateTime
        Public Property SEND_VIA_EMAIL As Byte
        Public Property SETTLEMENT_DISC_RATE As Decimal
        Public Property SETTLEMENT_DUE_DAYS As Short
        Public Property STATUS As Byte
        Public Property TAKEN_BY As String
        Public Property UNALLOCATED_NETVALUE_DISCOUNT As Decimal
        Public Property documentType As SageDocumentType
        Public Property grossTotal As Decimal
        Public Property lineItems As List(Of LineItemFunctions.LineItem)
        Public Property RecordNumber As Integer
        Friend Property fullyLoaded As Boolean = False
        Public Property CONSIGNMENT_REF As String
        Public Property COST_CODE_ID As Integer
        Public Property COURIER As Short
        Public Property PROJECT_ID As Integer
        Public Property SUPP_DISC_RATE As Decimal
        Public Property SUPP_ORDER_NUMBER As String
        Public Property SUPP_TEL_NUMBER As String
        Friend Function getLedgerDocumentDescription(Optional showDetailsInLists As Boolean = False) As String
            Throw New NotImplementedException()
        End Function
    End Class
    Public Enum SageDocumentType
        INVOICE = 0
        SALES_ORDER = 1
        PURCHASE_ORDER = 2
        None = 99
        SINGLE_NOMINAL_TRANSACTION = 3
        PURCHASE_INVOICE = 4
        CREDIT = 5
    End Enum
End Module

Partial Module ImportHelpers
    Public Class ImportRecord
        ' The Int32 at offset 1476 of a contact record, set under each of these names by the parsers.
        Private _recordNumber As Integer
        Friend Sub SetRecordNumber(value As Integer)
            _recordNumber = value
        End Sub
        Friend Sub SetRecordId(value As Integer)
            _recordNumber = value
        End Sub
        Friend Sub SetContactId(value As Integer)
            _recordNumber = value
        End Sub
        Friend Sub byn(value As Integer)
            _recordNumber = value
        End Sub
        Friend Sub SetRecordIndex(value As Integer)
            _recordNumber = value
        End Sub
        Friend Sub SetUnitFactor(value As Integer)
            _recordNumber = value
        End Sub
        Friend Sub SetLicenseNumber(value As Integer)
            _recordNumber = value
        End Sub
        Friend Sub SetVatNumber(value As Integer)
            _recordNumber = value
        End Sub
        Friend Property RecordId As Integer
            Get
                Return _recordNumber
            End Get
            Set(value As Integer)
                _recordNumber = value
            End Set
        End Property
        Public AccountReference As String
        Public Name As String
        Public Analysis2 As String
        Public Address1 As String
        Public Address2 As String
        Public Address3 As String
        Public Address4 As String
        Public Address5 As String
        Public Analysis1 As String
        Public Analysis3 As String
        Public Analysis4 As String
        Public Analysis5 As String
        Public StockCode As String
        Public JobReference As String
        Public TakenBy As String
    End Class
End Module

Partial Public Module PriceFunctions
    Public Enum PriceListType
        ''' <summary>
        ''' Each value doubles as the character code that Chr() puts in front of the reference in
        ''' price list codes and lookup keys. Changing a value changes every key.
        ''' </summary>
        CUSTOMER = 80
        SPECIAL = 83
        SUPPLIER = 85
    End Enum
    Public Enum RounderDirection
        ''' <summary>
        ''' No explicit values, so members number from 0 in order. Inserting or reordering members
        ''' renumbers any stored values.
        ''' </summary>
        UP
        DOWN
        NEAREST
    End Enum
    Public Enum RounderMethod
        ROUND_TO
        MULTIPLES_OF
    End Enum
End Module

Partial Module RecordExceptions
    Public Class EmptyPlaceholder
        Friend Shared Sub CloseAccountingSoftware()
            Throw New NotImplementedException()
        End Sub
    End Class
End Module

