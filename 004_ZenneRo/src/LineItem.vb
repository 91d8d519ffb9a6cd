Imports System.Reflection
Imports ZenneRo.LedgerDocumentFunctions

Partial Module LineItemFunctions

<Serializable(), ObfuscationAttribute(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
Partial Public Class LineItem
    Inherits SageDataObject

    'static properties of the Line Item object
    Private Shared _INDEX_FILE_NAME As String = Nothing 'must be set in child class.
         'value is set in the child class. Do not change these values!
    Private Shared _INDEX_FILE_TYPE As Integer = -1 'must be set in child class
    ''' <summary>
    ''' Each data file name pairs with the DATA_FILE_TYPE value of the same document type below.
    ''' </summary>
    Friend Shared DATA_FILE_NAME_INVOICE As String = "SIH"
    Friend Shared DATA_FILE_NAME_SALES_ORDER As String = "SOH"
    Friend Shared DATA_FILE_NAME_PURCHASE_ORDER As String = "POH"
    Private Shared _DATA_FILE_TYPE_INVOICE As Integer = 29
    Private Shared _DATA_FILE_TYPE_SALES_ORDER As Integer = 72
    Private Shared _DATA_FILE_TYPE_PURCHASE_ORDER As Integer = 56

    Private _comment1 As String 'LITM COMMENT 1
    Private _comment2 As String 'LITM COMMENT 2
    Private _documentType As SageDocumentType = SageDocumentType.None
         'either SOP order or SOP invoice

    Private _lineProduct As ProductFunctions.ProductCode 'LITM STOCK CODE
         'this is the product at line level.  this value COULD be blank.
         'DO NOT INITIALISE!!
    Private _stockCode As String
    Private _externalInvoices As List(Of PurchaseOrderFunctions.PocExternalInvoice) = Nothing

#Region "invoicing Collections"
    ''' <summary>
    ''' Each document type has its own lock, loaded flag, list and integer-keyed lookup. Loading or
    ''' locking one type leaves the others untouched.
    ''' </summary>
    Private Shared invoiceLineItemLock As New Object
    Private Shared invoiceLineItemsLoaded As Boolean = False
    Private Shared invoiceLineItems As List(Of LineItemFunctions.LineItem) = Nothing
    Private Shared invoiceLineItemLookup As Dictionary(Of Integer, LineItem) = Nothing
#End Region
#Region "Sales Order Collections"
    Private Shared salesOrderLineItemLock As New Object
    Private Shared salesOrderLineItemsLoaded As Boolean = False
    Private Shared salesOrderLineItems As List(Of LineItemFunctions.LineItem) = Nothing
    Private Shared salesOrderLineItemLookup As Dictionary(Of Integer, LineItem) = Nothing
#End Region
#Region "Purchase Order Lookup"
    Private Shared purchaseOrderLineItemLock As New Object
    Private Shared purchaseOrderLineItemsLoaded As Boolean = False
    Private Shared purchaseOrderLineItems As List(Of LineItemFunctions.LineItem) = Nothing
    Private Shared purchaseOrderLineItemLookup As Dictionary(Of Integer, LineItem) = Nothing
#End Region

    Public Sub New(ByVal parentDocument As LedgerDocument)
        ' A Nothing parent is only logged and construction continues. Each constructor logs its
        ' own event id (48008 to 48011, 48019, 48020), so the log shows which one was used.
        If parentDocument Is Nothing Then EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Causing parent object for Line Item cannot be null", 48008, 0, 0)
        Me.parentDocument = parentDocument
        setDefaultValuesForConstructors()
    End Sub

    Public Sub New(ByRef parentDocument As LedgerDocument, ByVal supplierDefaultNominalCode As String)
        If parentDocument Is Nothing Then EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Causing parent object for Line Item cannot be null", 48009, 0, 0)
        Me.parentDocument = parentDocument
        setDefaultValuesForConstructors()
        ' The nominal code is assigned after the defaults so that setDefaultValuesForConstructors
        ' cannot replace it.
        Me.NOMINAL_CODE = supplierDefaultNominalCode

    End Sub
    Friend Sub New(ByRef parentDocument As LedgerDocument, ByVal theCustomer As CustomerFunctions.Customer)
        If parentDocument Is Nothing Then EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Causing parent object for Line Item cannot be null", 48010, 0, 0)
        Me.parentDocument = parentDocument
        setDefaultValuesForConstructors()
        ' Without a customer, the tax code keeps whatever the defaults set.
        If theCustomer IsNot Nothing Then
            Me.TAX_CODE = theCustomer.DEF_TAX_CODE
        End If
    End Sub
    Friend Sub New(ByRef parentDocument As LedgerDocument, ByVal theSupplier As SupplierFunctions.SupplierCode)
        If parentDocument Is Nothing Then EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Causing parent object for Line Item cannot be null", 48011, 0, 0)
        Me.parentDocument = parentDocument
        setDefaultValuesForConstructors()
    End Sub

    ''' <summary>
    ''' Here parentDocument stays Nothing and no defaults are applied.
    ''' </summary>
    Public Sub New()
        'currently is just used by the responseMask (bound fields) constructor when naked lines are being added to the order.
    End Sub

#Region "Ixnorex specific constructors"
    ''' <summary>
    ''' This constructor does not call setDefaultValuesForConstructors, so any field not assigned
    ''' below keeps its type default.
    ''' </summary>
    Friend Sub New(ByVal ixnorexLineItem As IxnorexOrderLineTO, ByVal sageSalesOrder As SalesOrderFunctions.SalesOrder)
        If sageSalesOrder Is Nothing Then EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Causing parent object for Line Item cannot be null", 48019, 0, 0)
        ' A Nothing ixnorexLineItem throws as soon as a field is read. A Nothing sales order is
        ' only logged.
        With ixnorexLineItem
            ' Only a vat value of exactly "VT/1" gives tax code 1. Every other value, including
            ' Nothing, gives 0. IIf returns Object, so the value is converted when it is assigned
            ' to TAX_CODE.
            Dim taxBitField = IIf(.vat = "VT/1", 1, 0)
            Me.parentDocument = sageSalesOrder
            Me.DESCRIPTION = "BOOK : " & .publication & "  QTY=" & .quantity & "  JD wanted to use this field to describe ... " & CStr(.classification)
            Me.COMMENT_1 = "Ixnorex URN:" & CStr(.urn)
            Me.COMMENT_2 = "Ixnorex LineId:" & CStr(.lineId)

            Me.TAX_CODE = taxBitField 'VT/1 = standard  UHH/2 = reducedRate    UHZ/0 = zero rate.
            Me.NET_AMOUNT = .netAmount
            ' The quantity is fixed at 1 and the unit price is the feed's net amount, so the net
            ' amount is the whole line. For example, netAmount 12.50 with quantity 3 becomes one
            ' unit at 12.50, and the 3 survives only in DESCRIPTION.
            Me.QTY_ORDER = 1
            Me.UNIT_PRICE = Me.NET_AMOUNT
            Me.STOCK_CODE = ixnorexLineItem.buildIxnorexStockCode()
            ' A stock code missing from the product list is logged as 48029 and thrown.
            ' Construction then fails and the override flags below are never set.
            If ProductFunctions.ProductCode.productListContainsProductCode(Me.STOCK_CODE) = False Then
                Dim badStockCodeErrorMessage = "Ixnorex stock code rejected by Sage - '" & Me.STOCK_CODE & "'"
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, badStockCodeErrorMessage, 48029, 0, 0)
                Throw New ReportGenerationException(badStockCodeErrorMessage)
            Else
                ' Department, discount, tax code and unit price are flagged as set here. Nominal
                ' code and tax amount are left unflagged, unlike the discount-invoice line.
                Me.departmentCodeIsOverridden = True
                Me.discountIsOverridden = True
                Me.nominalCodeIsOverridden = False
                Me.taxAmountIsOverridden = False
                Me.taxCodeIsOverridden = True
                Me.unitPriceIsOverridden = True
            End If

            ' This runs last, after quantity, unit price and the override flags are in place.
            Me.updateNetAmount()
        End With
    End Sub
#End Region
#Region "DiscountInvoice Constructors"
    ''' <summary>
    ''' this sub/constructor is for discount invoices only.  Refer SalesInvoiceFunctions.generateDiscountInvoice.
    ''' </summary>
    ''' <param name="publicationName"></param>
    ''' <param name="nominalCode"></param>
    ''' <param name="isVatable"></param>
    ''' <param name="netValue"></param>
    ''' <remarks>
    ''' The only entry point for this sub is in SalesInvoiceFunctions.generateDiscountInvoice
    ''' </remarks>
    Friend Sub New( _
      ByVal sageInvoice As SalesInvoiceFunctions.Invoice, _
      ByVal publicationName As String, _
      ByVal nominalCode As String, _
      ByVal isVatable As Boolean, _
      ByVal netValue As Decimal)
        If sageInvoice Is Nothing Then EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Causing parent object for Line Item cannot be null", 48020, 0, 0)

        ' This constructor skips setDefaultValuesForConstructors. Every value it needs is assigned
        ' here, and all six override flags are set, including nominal code and tax amount.
        Me.parentDocument = sageInvoice
        Me.DESCRIPTION = String.Format("Discount applied on Publication {0}", publicationName)
        Me.NOMINAL_CODE = nominalCode
        ' Vatable lines get tax code 1 and others get 0, the same codes the Ixnorex constructor
        ' uses.
        Me.TAX_CODE = If(isVatable, 1, 0)
        Me.NET_AMOUNT = netValue
        Me.QTY_ORDER = 1
        Me.UNIT_PRICE = Me.NET_AMOUNT
        Me.departmentCodeIsOverridden = True
        Me.discountIsOverridden = True
        Me.nominalCodeIsOverridden = True
        Me.taxAmountIsOverridden = True
        Me.taxCodeIsOverridden = True
        Me.unitPriceIsOverridden = True
        Me.updateNetAmount()
    End Sub
#End Region

#Region "static properties"
    ''' <summary>
    ''' These are Shared, so setting one changes it for every LineItem in the process.
    ''' </summary>
    Friend Shared Property INDEX_FILE_NAME As String
        Get
            Return _INDEX_FILE_NAME
        End Get
        Set(value As String)
            _INDEX_FILE_NAME = value
        End Set
    End Property

    Friend Shared Property INDEX_FILE_TYPE As Integer
        Get
            Return _INDEX_FILE_TYPE
        End Get
        Set(value As Integer)
            _INDEX_FILE_TYPE = value
        End Set
    End Property

    Friend Shared Property DATA_FILE_TYPE_INVOICE As Integer
        Get
            Return _DATA_FILE_TYPE_INVOICE
        End Get
        Set(value As Integer)
            _DATA_FILE_TYPE_INVOICE = value
        End Set
    End Property

    Friend Shared Property DATA_FILE_TYPE_SALES_ORDER As Integer
        Get
            Return _DATA_FILE_TYPE_SALES_ORDER
        End Get
        Set(value As Integer)
            _DATA_FILE_TYPE_SALES_ORDER = value
        End Set
    End Property

    Friend Shared Property DATA_FILE_TYPE_PURCHASE_ORDER As Integer
        Get
            Return _DATA_FILE_TYPE_PURCHASE_ORDER
        End Get
        Set(value As Integer)
            _DATA_FILE_TYPE_PURCHASE_ORDER = value
        End Set
    End Property
#End Region

    Public Property externalInvoices As List(Of PurchaseOrderFunctions.PocExternalInvoice)
        Get
            Return _externalInvoices
        End Get
        Set(value As List(Of PurchaseOrderFunctions.PocExternalInvoice))
            _externalInvoices = value
        End Set
    End Property

#Region "simple properties - parent object is defined in Data2.vb"
    'this property is required by the calling object
    'which also has a recordNumber property.
    'just cross-assign the recordNumber to the objRecordNumber
    ' which in turn calls the reading code on first use.
    Friend Overrides Function getRecordNumber() As Integer
        ' This returns the RecordNumber of the base object unchanged.
        Return Me.RecordNumber
    End Function

    'this references to the object doing the call ...
    Friend Property parentDocument As LedgerDocument = Nothing

    Friend ReadOnly Property lineProduct() As ProductFunctions.ProductCode
        Get
            ' A ReportGenerationException while resolving the product is swallowed, and the line
            ' gets an empty product in its place.
            Try
                setLineProductIfNecessary()
            Catch ex As ReportGenerationException
                _lineProduct = New ProductFunctions.ProductCode
            End Try
            ' This never returns Nothing. When no product is stored, a fresh empty one is returned
            ' on each call and not kept, so changes made to it are lost.
            If _lineProduct Is Nothing Then
                Return New ProductFunctions.ProductCode
            Else
                Return _lineProduct 'value could legitimately be blank ...
            End If
        End Get
    End Property

    Friend Sub setLineProduct(value As ProductFunctions.ProductCode)
        _lineProduct = value
    End Sub

#End Region


    'the following properties can be found within the associated stock item
    'these are the default values or can be changed by the one-time-buyers ..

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
    Public Property CURRENCY As Short 'LITM CURRENCY
    Public Property DELIVERY_DATE As Date 'LITM DELIVERY DATE
         'this property will always contain a valid value ... and be independent of DUE_DATE
    Public Property DEPT_NUMBER As Short 'LITM DEPARTMENT
    Public Property DESCRIPTION As String 'LITM DESCRIPTION
    Public Property DISCOUNT_AMOUNT As Decimal 'LITM DISC VALUE
    Public Property DISCOUNT_RATE As Decimal = 0.0 'LITM DISC RATE
    Public Property DUE_DATE As Date 'LITM DUE DATE
         'this field does not appear to be currently used ...
    Public Property EXT_ORDER_LINE_REF As Integer 'LITM EXT ORDER LINE REF
    Public Property EXT_ORDER_REF As String 'LITM EXT ORDER REF
    Public Property FOREIGN_GROSS As Decimal 'LITM CURRENCY VALUE
    Public Property FOREIGN_RATE As Decimal = 1.0 'LITM CURRENCY RATE
End Class

End Module
