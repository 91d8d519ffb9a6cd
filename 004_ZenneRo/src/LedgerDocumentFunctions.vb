Imports System.Reflection
Imports System.Text
Imports AdvantageCommonCode
Imports System.Web.HttpUtility
Imports AdvantageCommonCode.TransportClasses
Imports AdvantageCommonCodeCSharp
Imports Newtonsoft.Json

Module LedgerDocumentFunctions

    ''' <summary>
    ''' Invoice type codes whose lines are posted as stock items rather than service items.
    ''' </summary>
    Friend StockInvoiceTypeCodes As List(Of Short) = New List(Of Short) From {0, 1, 3, 6, 5, 6, 9}

    Friend NotInheritable Class ServiceCodeTable
        Private Shared serviceInvoiceTypeCodes As List(Of Short) = New List(Of Short) From {2, 7, 8, 4}
    End Class

    Partial Friend NotInheritable Class DocumentOptions
        Private flag1 As Boolean
        Private flag2 As Boolean
        Private flag3 As Boolean
        Private text As String
        Private flag4 As Boolean
        Private flag5 As Boolean
        Private targetDocumentType As SageDocumentType
        Private status As DocumentStatus
        Private flag6 As Boolean
        Private flag7 As Boolean
        Private flag8 As Boolean
        Private flag9 As Boolean
        Private flag10 As Boolean
        Private flag11 As Boolean
        Private list1 As List(Of String)
        Private flag12 As Boolean
        Private list2 As List(Of String)

        ''' <summary>
        ''' The defaults are a purchase order with Order status, both lists Nothing and every flag
        ''' False.
        ''' </summary>
        Friend Sub New()
            setFlag1(False)
            setFlag2(False)
            setFlag3(False)
            setText(String.Empty)
            setFlag4(False)
            setFlag5(False)
            setDocumentType(SageDocumentType.PURCHASE_ORDER)
            setStatus(DocumentStatus.Order)
            setFlag6(False)
            setFlag7(False)
            setFlag8(False)
            setFlag9(False)
            setFlag10(False)
            setFlag11(False)
            setList1(Nothing)
            setFlag12(False)
            setList2(Nothing)
        End Sub
    End Class

    Friend NotInheritable Class ReservedDocumentState
    End Class

    Friend NotInheritable Class ReservedDocumentMarker
    End Class

#Region "Class LedgerDocument - base class for Invoice, SalesOrder, SalesQuote, PurchasesOrder"

    <Serializable()>
    <Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public MustInherit Class LedgerDocument : Inherits SageDataObject
        Implements ICloneable

        ''' <summary>
        ''' settingsPrefix looks up this map directly, so documentType None raises
        ''' KeyNotFoundException.
        ''' </summary>
        Private _settingsPrefixBySageDocument = New Dictionary(Of SageDocumentType, String) From {{SageDocumentType.INVOICE, "InvSetting%"}, {SageDocumentType.PURCHASE_ORDER, "PINSetting%"}, {SageDocumentType.SALES_ORDER, "SOPSetting%"}}

        '4 properties that are not stored in the database themselves, but need to be accessed in a few places: 
        Public Property documentType As SageDocumentType
        Public Property theInvoiceSourceId As Integer

        Public Property theInvoiceSubType As Short

        Friend Property theInvoiceType As Short

        Public Property id As Integer
        Public Property memorisedName As String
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
        Public Property CONSIGNMENT_REF As String
        Public Property CONTACT_NAME As String
        Public Property COURIER As Short
        ''' <summary>
        ''' The property is named CURRENCYID in code but is read and written as "CURRENCY" in JSON.
        ''' </summary>
        <JsonProperty("CURRENCY")>
        Public Property CURRENCYID As Short
        Public Property CURRENCY_USED As Short
        Public Property CUST_DISC_RATE As Decimal
        Public Property CUST_ORDER_NUMBER As String
        Public Property CUST_TEL_NUMBER As String
        Public Property DEF_TAX_CODE As Integer
        Public Property DEL_ADDRESS_1 As String
        Public Property DEL_ADDRESS_2 As String
        Public Property DEL_ADDRESS_3 As String
        Public Property DEL_ADDRESS_4 As String
        Public Property DEL_ADDRESS_5 As String
        Public Property DELETED_FLAG As Short
        Public Property DELIVERY_NAME As String
        Public Property DISCOUNT_COMMENT1 As String
        Public Property DISCOUNT_COMMENT2 As String
        Public Property DISCOUNT_TYPE As Short
        Public Property DUNS_NUMBER As String
        Public Property EMAILED As Byte
        Public Property EURO_GROSS As Decimal
        Public Property EURO_RATE As Decimal
        Public Property EXTERNAL_USAGE As Integer
        Public Property FIRST_ITEM As Integer
        Public Property FOREIGN_GROSS As Decimal
        Public Property FOREIGN_RATE As Decimal = 1
        Public Property GDN_NUMBER As Integer
        Public Property GLOBAL_DEPT_NUMBER As Integer
        Public Property GLOBAL_DETAILS As String
        Public Property GLOBAL_NOM_CODE As String
        Public Property GLOBAL_TAX_CODE As Integer
        Public Property INTRASTAT_STATUS As Short
        Public Property INVOICE_DATE As DateTime
        Public Property INVOICE_NUMBER_FOR_INVOICES As Integer
        Public Property INVOICE_NUMBER As String
        Public Property INVOICE_TYPE_CODE As Short
        Public Property ITEMS_NET As Decimal
        Public Property ITEMS_TAX As Decimal
        Public Property LAST_NETVALUE_DISCOUNT As Decimal
        Public Property LAST_UPDATED As DateTime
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
        Public Property PAYMENT_REF As String
        Public Property PAYMENT_DUE_DATE As DateTime
        Public Property PAYMENT_TAX_CODE As Short
        Public Property PAYMENT_TYPE As Integer
        Public Property POSTED_CODE As Byte
        Public Property PRACTICE_SOLUTIONS_REFN As String
        Public Property PRINTED_CODE As Byte
        Public Property QUOTE_EXPIRY As DateTime
        Public Property QUOTE_STATUS As Short
        Public Property RECORD_CREATE_DATE As DateTime
        Public Property RECORD_DELETED As Integer
        Public Property RECORD_MODIFY_DATE As DateTime
        Public Property RECURRING_REFERENCE As String
        Public Property SEND_VIA_EMAIL As Byte
        Public Property SETTLEMENT_DISC_RATE As Decimal
        Public Property SETTLEMENT_DUE_DAYS As Short
        Public Property STATUS As Byte
        Public Property TAKEN_BY As String
        Public Property TOTAL_BYTES As Integer
        Public Property UNALLOCATED_NETVALUE_DISCOUNT As Decimal

        'Some properties which are very similar Are given across many tables, but are not keys for them
        Public Property grossTotal As Decimal
        Public Property baseGrossTotal As Decimal
        Public Property description As String
        Public Property COST_CODE_ID As Integer
        Public Property DELIVERY_DATE As DateTime
        Public Property DUE_DATE As DateTime
        Public Property PROJECT_ID As Integer
        Public Property SUPP_DISC_RATE As Decimal
        Public Property SUPP_ORDER_NUMBER As String
        Public Property SUPP_TEL_NUMBER As String

        'Some properties which are not available in internet supplied data
        Public Property DEL_ADDRESS_CONTACT As String
        Public Property DEL_ADDRESS_TELEPHONE As String
        Public Property DEL_ADDRESS_TELEPHONE2 As String
        Public Property DEL_ADDRESS_EMAIL As String

        Public Property RecordNumber As Integer
        Friend Property fullyLoaded As Boolean = False

        ''' <summary>
        ''' In JSON the lines travel under "poLines" for every document type.
        ''' </summary>
        <JsonProperty("poLines")>
        Public Property lineItems As List(Of LineItemFunctions.LineItem)
        Public Property lineItemsDeleted As List(Of Integer) = Nothing
        Public Property poVersion As Integer
        Friend Property selected As Boolean = False
        Public Property documents As List(Of AttachedDocument) = Nothing
        Public Property targetCustomerEmailIds As List(Of Integer) = Nothing
        Public Property deliveryInvoiced As Boolean = False
        Public Property carriageDeliveryId As String = Nothing
        Friend Property categoryDiscountsApply As Boolean
        Friend Property foreignRateNotSupplied As Boolean = False
        Friend Property dueDateWasSuppliedInImportFile As Boolean = False

        Private Const LINE_DETAILS_MAX_LENGTH_TO_APPEND As Integer = 400

        ''' <summary>
        ''' MinValue equals Nothing for a DateTime, which the posting code treats as no due date.
        ''' </summary>
        Public Sub New()
            DUE_DATE = DateTime.MinValue
        End Sub

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

        Friend ReadOnly Property isOrder As Boolean
            Get
                Return documentType = SageDocumentType.SALES_ORDER OrElse documentType = SageDocumentType.PURCHASE_ORDER
            End Get
        End Property

        Friend ReadOnly Property isSalesLedgerDocument As Boolean
            Get
                Return documentType = SageDocumentType.SALES_ORDER OrElse documentType = SageDocumentType.INVOICE
            End Get
        End Property

        Friend ReadOnly Property settingsPrefix As String
            Get
                Return _settingsPrefixBySageDocument(documentType)
            End Get
        End Property

        ''' <summary>
        ''' Gets a description of this invoice, including all of its line items (with details if they are services). Services always appear in lists with details.
        ''' </summary>
        ''' <returns></returns>
        Friend Function getLedgerDocumentDescription(Optional showDetailsInLists As Boolean = False) As String

            Dim returnValue As New StringBuilder()

            For Each aLineItem As LineItemFunctions.LineItem In lineItems

                Try

                    Dim itemText As String = Nothing

                    ' Service text falls back to DESCRIPTION when it is Nothing or empty.
                    If showDetailsInLists AndAlso aLineItem.lineProduct.isServiceProduct Then
                        itemText = aLineItem.serviceItemText
                        If itemText Is Nothing OrElse itemText = String.Empty Then
                            itemText = aLineItem.DESCRIPTION
                        End If
                        If Not itemText Is Nothing AndAlso itemText.Length > LINE_DETAILS_MAX_LENGTH_TO_APPEND Then
                            itemText = itemText.Substring(0, LINE_DETAILS_MAX_LENGTH_TO_APPEND)
                        End If
                    Else
                        itemText = aLineItem.DESCRIPTION
                    End If

                    If Not (itemText Is Nothing) AndAlso itemText.Length > 0 Then
                        If returnValue.Length > 0 Then returnValue.Append(", ")
                        returnValue.Append(itemText)
                    End If

                Catch noReferenceException As NullReferenceException
                    'Assume this is caused by the current line not existing in the table. This will happen if the invoice has been moved elsewhere. The bug does not result in death so ignore the action.
                End Try
            Next

            Return returnValue.ToString()

        End Function

        Public ReadOnly Property ORDER_NUMBER_AS_INTEGER As Integer
            Get
                Return getOrderNumberAsInteger()
            End Get
        End Property

        ''' <summary>
        ''' Every document type is found by the line's INVOICE_NUMBER. None and any other value are
        ''' logged and throw.
        ''' </summary>
        Friend Shared Function findParentDocumentForLineItem(aLineItem As LineItemFunctions.LineItem, documentType As SageDocumentType)
            Dim parentDocument As LedgerDocument = Nothing

            Select Case documentType

                Case SageDocumentType.SALES_ORDER
                    parentDocument = SalesOrderFunctions.SalesOrder.getSalesOrderByOrderNumber(aLineItem.INVOICE_NUMBER)

                Case SageDocumentType.INVOICE
                    parentDocument = CType(SalesInvoiceFunctions.Invoice.getInvoiceByInvRef(aLineItem.INVOICE_NUMBER), LedgerDocument)

                Case SageDocumentType.PURCHASE_ORDER
                    parentDocument = PurchaseOrderFunctions.PurchaseOrder.getPurchaseOrderByOrderNumber(aLineItem.INVOICE_NUMBER)

                Case Else
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "LedgerDocument derived enumeration value of " & documentType, 47024, 0, 0)
                    Throw New NotImplementedException(MESSAGE_LOCAL_ENUMERATION_NOT_HANDLED)

            End Select

            Return parentDocument

        End Function

        ''' <summary>
        ''' Purchase orders are not listed, so they receive the unhandled-enumeration message rather
        ''' than an exception.
        ''' </summary>
        Friend Function getDocumentTypeAsString(capitaliseInitialLetter As Boolean) As String

            If capitaliseInitialLetter Then
                Select Case documentType
                    Case SageDocumentType.INVOICE
                        Return "Invoice"
                    Case SageDocumentType.SALES_ORDER
                        Return "Sales Order"
                    Case Else
                        Return MESSAGE_LOCAL_ENUMERATION_NOT_HANDLED
                End Select
            Else
                Select Case documentType
                    Case SageDocumentType.INVOICE
                        Return "invoice"
                    Case SageDocumentType.SALES_ORDER
                        Return "sales order"
                    Case Else
                End Select
                Return MESSAGE_LOCAL_ENUMERATION_NOT_HANDLED
            End If

        End Function

        Friend Function getAccountType() As Constants.AccountType

            Select Case documentType
                Case SageDocumentType.SALES_ORDER, SageDocumentType.INVOICE
                    Return Constants.AccountType.sdoCustomer
                Case SageDocumentType.PURCHASE_ORDER
                    Return Constants.AccountType.sdoSupplier
                Case Else
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "LedgerDocument derived enumeration value of " & documentType, 47027, 0, 0)
                    Throw New NotImplementedException(MESSAGE_LOCAL_ENUMERATION_NOT_HANDLED)
            End Select

        End Function

        ''' <summary>
        ''' This returns 0 for an empty, Nothing or non-numeric ORDER_NUMBER. A number outside the
        ''' Integer range, such as "12345678901", raises an OverflowException that is not caught
        ''' here.
        ''' </summary>
        Friend Function getOrderNumberAsInteger() As Integer

            Dim result As Integer

            Dim returnValue As Integer = 0

            If Not ORDER_NUMBER = String.Empty Then
                Try
                    result = Integer.Parse(ORDER_NUMBER)
                    Return result
                Catch ex As FormatException
                End Try
            End If

            Return returnValue

        End Function

        Friend Function getCustomer() As CustomerFunctions.Customer
            ' For purchase orders, or an empty ACCOUNT_REF, this returns Nothing without any
            ' lookup. AndAlso means getAccountType is only reached when ACCOUNT_REF is non-empty.
            If Not String.IsNullOrEmpty(ACCOUNT_REF) AndAlso getAccountType() = Constants.AccountType.sdoCustomer Then
                Return CustomerFunctions.Customer.findByAccountRef(ACCOUNT_REF)
            End If
            Return Nothing
        End Function

        Friend Function getSupplier() As SupplierFunctions.SupplierCode
            Return If(ACCOUNT_REF IsNot Nothing AndAlso ACCOUNT_REF <> String.Empty AndAlso getAccountType() = Constants.AccountType.sdoSupplier, SupplierFunctions.SupplierCode.findByAccountRef(ACCOUNT_REF), Nothing)
        End Function

        ''' <summary>
        ''' Whether the invoice type of this document is posted with service lines.
        ''' </summary>
        Friend ReadOnly Property isServiceLedgerDocument As Boolean
            Get
                ' This tests INVOICE_TYPE_CODE, while posting in addInvoiceItem tests
                ' theInvoiceType.
                Return Not StockInvoiceTypeCodes.Contains(INVOICE_TYPE_CODE)
            End Get
        End Property

        ''' <summary>
        ''' Checks to see that the currency details are entered on this invoice. Using the base currency into Foreign Currency Records has been a common error. This check fixes this error.
        ''' </summary>
        Friend Sub checkExchangeRateAndGrossTotal()
            ' A rate of zero or below becomes 1. baseGrossTotal is derived only when it is still
            ' 0. For example, a grossTotal of 120 at rate 1.2 gives 100.
            If FOREIGN_RATE <= 0 Then
                FOREIGN_RATE = 1
            End If
            If baseGrossTotal = 0 Then
                baseGrossTotal = grossTotal / FOREIGN_RATE
            End If
        End Sub

        Friend Sub calculateInvoiceTotals()

            ' All totals are reset first so that calling this twice does not double them.
            BASE_TOT_NET = 0
            BASE_TOT_TAX = 0
            ITEMS_NET = 0
            ITEMS_TAX = 0
            grossTotal = 0
            baseGrossTotal = 0

            'Before working out the total gross, we need to check that the exchange rate has been entered, as with entering into Gross Invoice total it is a common error to enter the amount in the currency but not the exchange rate.
            If FOREIGN_RATE <= 0 Then
                FOREIGN_RATE = 1
            End If

            'Now work through applying the exchange rate.
            For Each aLineItem As LineItemFunctions.LineItem In lineItems

                'Confirm that the line currency is right.
                aLineItem.CURRENCY = CURRENCYID
                aLineItem.FOREIGN_RATE = FOREIGN_RATE

                ' Now the tax value for the line is calculated.
                If Not aLineItem.taxAmountIsOverridden Then
                    Dim taxCodeKey As String = aLineItem.TAX_CODE
                    Dim taxRate As Decimal = TaxFunctions.TaxCode.getTaxCodeFromList(taxCodeKey).RATE
                    aLineItem.TAX_AMOUNT = aLineItem.NET_AMOUNT * (taxRate / 100)
                End If

                ' And the Net value for the line calculated.
                aLineItem.updateNetAmount()

                'Accumulate the running totals for items in foreign currency.
                BASE_TOT_NET = BASE_TOT_NET + aLineItem.BASE_NET
                BASE_TOT_TAX = BASE_TOT_TAX + aLineItem.BASE_TAX
                ITEMS_NET = ITEMS_NET + aLineItem.NET_AMOUNT
                ITEMS_TAX = ITEMS_TAX + aLineItem.TAX_AMOUNT
                grossTotal = grossTotal + aLineItem.NET_AMOUNT + aLineItem.TAX_AMOUNT
                baseGrossTotal = baseGrossTotal + aLineItem.BASE_NET + aLineItem.BASE_TAX

            Next
            ' NET NOW CONTAINS THE NET OF EVERY LINE ON THE INVOICE.

            'Now set the vat for the carriage.
            Dim carriageTaxRate As Decimal = TaxFunctions.TaxCode.getTaxCodeFromList(CARR_TAX_CODE).RATE
            CARR_TAX = CARR_NET * (carriageTaxRate / 100)

            'Convert carriage net from the default currency to the foreign one
            BASE_CARR_NET = CARR_NET / FOREIGN_RATE
            BASE_CARR_TAX = CARR_TAX / FOREIGN_RATE

            'Add on the current values
            grossTotal = grossTotal + CARR_NET + CARR_TAX
            baseGrossTotal = baseGrossTotal + BASE_CARR_NET + BASE_CARR_TAX

            ' Set the foreign currency gross value.
            FOREIGN_GROSS = grossTotal

            ' Do Euro bit
            ' I'm not getting a full list of currencies so default to just going and getting
            ' the exchange rate for Euros if we are not told it.
            If EURO_RATE = 0 Then
                Try
                    ' I can see this is very hacky but as the Exchange rates are dynamic Codes
                    ' in Sage we can not enumerate an Enumeration to lookup the currency code.
                    EURO_RATE = CurrencyFunctions.Currency.getCurrencyByCountryName("EURO").EXCHANGE_RATE
                Catch
                End Try
            End If

            ' When EURO_RATE stays 0, EURO_GROSS keeps its previous value. Otherwise, for example,
            ' a gross of 110 at 1.1 gives 100.
            If EURO_RATE <> 0.0 Then
                EURO_GROSS = grossTotal / EURO_RATE
            End If
        End Sub

        ''' <summary>
        ''' The delivery line is not added to lineItems here. Its ITEM_NUMBER of -1 stands until
        ''' ensureLineItemNumbersAreSetCorrectly renumbers it.
        ''' </summary>
        Friend Function createDeliveryLineItem() As LineItemFunctions.LineItem

            Dim deliveryLineItem As New LineItemFunctions.LineItem(Me)
            With deliveryLineItem
                .DESCRIPTION = "Delivery"
                .STOCK_CODE = "DELCHARGE"
                .NET_AMOUNT = CARR_NET
                .TAX_AMOUNT = CARR_TAX
                .TAX_CODE = CARR_TAX_CODE
                .NOMINAL_CODE = CARR_NOM_CODE
                .DEPT_NUMBER = CARR_DEPT_NUMBER
                .ITEM_NUMBER = -1
                .PROJECT_ID = PROJECT_ID
                .COST_CODE_ID = COST_CODE_ID
                .FUND_NUMBER = 0

                .QTY_ORDER = 1
                .QTY_DESPATCH = 0
                .QTY_DELIVERED = 1
                .QTY_INVOICED = 0
            End With

            'Fall back to the supplier's default nominal code, then to the purchase ledger default.
            If deliveryLineItem.NOMINAL_CODE = String.Empty Then
                Dim theSupplier As SupplierFunctions.SupplierCode = SupplierFunctions.SupplierCode.findByAccountRef(ACCOUNT_REF)
                deliveryLineItem.NOMINAL_CODE = theSupplier.DEF_NOM_CODE

                If deliveryLineItem.NOMINAL_CODE = String.Empty Then
                    deliveryLineItem.NOMINAL_CODE = SetupDataFunctions.SetupData.getSetupData(Constants.ConnectionMode.purchaseLedger, False).PURCHASE_NOMINAL
                End If
            End If

            deliveryLineItem.parentDocument = Me

            Return deliveryLineItem

        End Function

        ''' <summary>
        ''' Currency is resolved in two steps: the customer's currency id gives a code, and that
        ''' code is then looked up by symbol. Either lookup failing becomes a RecoverableException
        ''' naming the account or the currency.
        ''' </summary>
        Friend Sub setCurrencyFromCustomerRecord()

            Dim currencyCode As String = Nothing
            Try
                currencyCode = CurrencyFunctions.Currency.getCurrencyById(CustomerFunctions.Customer.findByAccountRef(ACCOUNT_REF).CURRENCY).CODE
            Catch ex As Lookups.LookupException
                Throw New RecoverableException("Unexpected error reading customer's currency from database, for " & ACCOUNT_REF & ". Please check customer record.")
            End Try

            Dim customersCurrency As CurrencyFunctions.Currency = Nothing
            Try
                customersCurrency = CType(Lookups.LookupTable.getDataObject(SetupDataFunctions.SetupData.STRING_SQL_CURRENCIES & " AND Symbol = @symbol", currencyCode), CurrencyFunctions.Currency)
            Catch ex As Lookups.LookupException
                Throw New RecoverableException("Unexpected error reading currency " & currencyCode & ". Please check customer record.")
            End Try

            CURRENCYID = customersCurrency.id

            ' A rate of 1 is treated like 0, so an explicit rate of 1 is replaced by the customer
            ' currency's rate.
            If FOREIGN_RATE = 0 Or FOREIGN_RATE = 1 Then
                FOREIGN_RATE = customersCurrency.EXCHANGE_RATE
            End If

            ' Lines receive the new currency and rate here, so they match the header even before
            ' totals are recalculated.
            For Each aLineItem As LineItemFunctions.LineItem In lineItems
                aLineItem.CURRENCY = CURRENCYID
                aLineItem.FOREIGN_RATE = FOREIGN_RATE
            Next aLineItem

        End Sub


        ''' <summary>
        ''' Links every line to this document, refreshes the line products and posts the invoice.
        ''' </summary>
        Public Sub createNavigatorInvoice()

            For Each aLineItem As LineItemFunctions.LineItem In Me.lineItems
                aLineItem.parentDocument = Me
            Next

            For Each aLineItem As LineItemFunctions.LineItem In Me.lineItems
                ' This will pull in the details of any special / master products
                aLineItem.changeInProduct(aLineItem.lineProduct, True)

            Next

            createInvoice()

        End Sub


        ''' <summary>
        ''' This function creates an invoice based on the structure created within the 
        ''' session. It calculates all the totals then inserts the invoice into the 
        ''' database.
        ''' </summary>
        Friend Sub createInvoice()
            ' Totals are worked out first. The header writes below post CARR_TAX and the line
            ' BASE_ values exactly as calculateInvoiceTotals leaves them.
            calculateInvoiceTotals()

            Dim oInvoicePost As Object = Nothing

            Select Case documentType

                Case SageDocumentType.INVOICE
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Calling Sage AddNew on Invoice API", 22004, 0, 0)

                    oInvoicePost = SageAccountsSession.GetHandle(False, False).AddNew("SalesInvoiceListSDO")
                    ' Set the invoice type accordingly.
                    Select Case theInvoiceType
                        ' The API invoice type comes from theInvoiceType. AddNew has already run
                        ' when an unlisted value throws, but no header field has been set yet.
                        ' Type 11 is handled here but is not in StockInvoiceTypeCodes, so its
                        ' lines post as service items.
                        Case 0, 1, 5, 6
                            oInvoicePost.SetInvoiceType = 261S
                        Case 2, 7, 8
                            oInvoicePost.SetInvoiceType = 264S
                        Case 3
                            oInvoicePost.SetInvoiceType = 265S
                        Case 9, 11
                            oInvoicePost.SetInvoiceType = 267S
                        Case 4
                            oInvoicePost.SetInvoiceType = 279S
                        Case Else
                            Throw New NotImplementedException("Unexpected invoiceType " & theInvoiceType & " in variable theInvoiceType.")
                    End Select

                    oInvoicePost.SetFields("SOP_NUMBER").GetValue = INVOICE_NUMBER_FOR_INVOICES
                    ' CByte throws OverflowException if INVOICE_TYPE_CODE is outside 0 to 255.
                    ' ORDER_TYPE below is converted the same way.
                    oInvoicePost.SetFields("INVOICE_TYPE_CODE").GetValue = CByte(INVOICE_TYPE_CODE)
                    oInvoicePost.SetFields("INVOICE_DATE").GetValue = INVOICE_DATE

                Case SageDocumentType.SALES_ORDER

                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Calling Sage AddNew on SO API", 22005, 0, 0)
                    'NB here 0 = order, 1 = quote
                    oInvoicePost = SageAccountsSession.GetHandle(False, False).AddNew("SalesOrderListSDO")

                    oInvoicePost.SetFields("ORDER_NUMBER").GetValue = ORDER_NUMBER
                    oInvoicePost.SetFields("ORDER_TYPE").GetValue = CByte(ORDER_TYPE)
                    oInvoicePost.SetFields("ORDER_DATE").GetValue = ORDER_DATE

                Case Else
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "LedgerDocument derived enumeration value of " & documentType, 47025, 0, 0)
                    Throw New NotImplementedException(MESSAGE_LOCAL_ENUMERATION_NOT_HANDLED)
            End Select

            ' Note that we add the account links between the customer and invoice on the invoice header.
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Set up customer details ", 22006, 0, 0)

            oInvoicePost.SetFields("ACCOUNT_REF").GetValue = DataHelpers.TruncateText(ACCOUNT_REF, 8) '@@ If ACCOUNT_REF has been incorrectly entered as longer than 8 characters, problems will be prevented by truncating to 8 characters. @@
            ' Text caps in this block: 8 for account and bank codes, 30 for telephone, contact and
            ' payment reference, 7 for order number, and 60 for names, addresses, notes, taken-by
            ' and customer order number.
            oInvoicePost.SetFields("DELIVERY_NAME").GetValue = DataHelpers.TruncateText(DELIVERY_NAME, 60)
            oInvoicePost.SetFields("DEL_ADDRESS_1").GetValue = DataHelpers.TruncateText(DEL_ADDRESS_1, 60)
            oInvoicePost.SetFields("DEL_ADDRESS_2").GetValue = DataHelpers.TruncateText(DEL_ADDRESS_2, 60)
            oInvoicePost.SetFields("DEL_ADDRESS_3").GetValue = DataHelpers.TruncateText(DEL_ADDRESS_3, 60)
            oInvoicePost.SetFields("DEL_ADDRESS_4").GetValue = DataHelpers.TruncateText(DEL_ADDRESS_4, 60)
            oInvoicePost.SetFields("DEL_ADDRESS_5").GetValue = DataHelpers.TruncateText(DEL_ADDRESS_5, 60)
            oInvoicePost.SetFields("CUST_DISC_RATE").GetValue = CUST_DISC_RATE
            oInvoicePost.SetFields("CUST_TEL_NUMBER").GetValue = DataHelpers.TruncateText(CUST_TEL_NUMBER, 30)
            oInvoicePost.SetFields("GLOBAL_TAX_CODE").GetValue = GLOBAL_TAX_CODE
            oInvoicePost.SetFields("SETTLEMENT_DISC_RATE").GetValue = SETTLEMENT_DISC_RATE
            oInvoicePost.SetFields("SETTLEMENT_DUE_DAYS").GetValue = SETTLEMENT_DUE_DAYS
            oInvoicePost.SetFields("PAYMENT_TYPE").GetValue = PAYMENT_TYPE

            ' calculateInvoiceTotals has already replaced any rate of zero or below with 1, so
            ' after it runs only foreignRateNotSupplied decides whether the rate and currency are
            ' sent. When neither is sent, the header keeps whatever the package assigns by
            ' default.
            If FOREIGN_RATE <> 0 And Not foreignRateNotSupplied Then
                oInvoicePost.SetFields("FOREIGN_RATE").GetValue = FOREIGN_RATE
                oInvoicePost.SetFields("CURRENCY").GetValue = CURRENCYID
            End If

            oInvoicePost.SetFields("CARR_NET").setValue = CARR_NET
            oInvoicePost.SetFields("CARR_TAX_CODE").setValue = CARR_TAX_CODE
            oInvoicePost.SetFields("CARR_TAX").setValue = CARR_TAX
            oInvoicePost.SetFields("CARR_NOM_CODE").setValue = CARR_NOM_CODE
            oInvoicePost.SetFields("CARR_DEPT_NUMBER").GetValue = CARR_DEPT_NUMBER
            oInvoicePost.SetFields("NAME").GetValue = DataHelpers.TruncateText(NAME, 60) '@@ Name must have an upper limit of 60 characters in the setFieldByName command to avoid problems caused in values being too long. This should be raised in the GUI via data input forms also. @@

            oInvoicePost.SetFields("ADDRESS_1").GetValue = DataHelpers.TruncateText(ADDRESS_1, 60)
            oInvoicePost.SetFields("ADDRESS_2").GetValue = DataHelpers.TruncateText(ADDRESS_2, 60)
            oInvoicePost.SetFields("ADDRESS_3").GetValue = DataHelpers.TruncateText(ADDRESS_3, 60)
            oInvoicePost.SetFields("ADDRESS_4").GetValue = DataHelpers.TruncateText(ADDRESS_4, 60)
            oInvoicePost.SetFields("ADDRESS_5").GetValue = DataHelpers.TruncateText(ADDRESS_5, 60)
            oInvoicePost.SetFields("BANK_CODE").GetValue = DataHelpers.TruncateText(BANK_CODE, 8)
            oInvoicePost.SetFields("NOTES_1").GetValue = DataHelpers.TruncateText(NOTES_1, 60)
            oInvoicePost.SetFields("NOTES_2").GetValue = DataHelpers.TruncateText(NOTES_2, 60)
            oInvoicePost.SetFields("NOTES_3").GetValue = DataHelpers.TruncateText(NOTES_3, 60)
            oInvoicePost.SetFields("CONTACT_NAME").GetValue = DataHelpers.TruncateText(CONTACT_NAME, 30)
            oInvoicePost.SetFields("COURIER").GetValue = COURIER
            oInvoicePost.SetFields("TAKEN_BY").GetValue = DataHelpers.TruncateText(TAKEN_BY, 60)
            oInvoicePost.SetFields("ORDER_NUMBER").GetValue = DataHelpers.TruncateText(ORDER_NUMBER, 7)
            oInvoicePost.SetFields("PAYMENT_REF").GetValue = DataHelpers.TruncateText(PAYMENT_REF, 30)
            ' This always sends an empty string. The header's PAYMENT_TAX_CODE property is not
            ' posted.
            oInvoicePost.SetFields("PAYMENT_TAX_CODE").GetValue = ""
            oInvoicePost.SetFields("CUST_ORDER_NUMBER").GetValue = DataHelpers.TruncateText(CUST_ORDER_NUMBER, 60)
            oInvoicePost.SetFields("QUOTE_STATUS").GetValue = QUOTE_STATUS
            oInvoicePost.SetFields("AMOUNT_PREPAID").GetValue = BASE_AMOUNT_PAID
            ' AMOUNT_PREPAID is assigned twice. The second assignment wins, so the field ends up
            ' holding AMOUNT_PREPAID, not BASE_AMOUNT_PAID.
            oInvoicePost.SetFields("AMOUNT_PREPAID").GetValue = AMOUNT_PREPAID

            ' Analysis fields were added in 2015.
            If SageAccountsSession.GetProductCode() >= 22 Then
                oInvoicePost.SetFields("ANALYSIS_1").GetValue = ANALYSIS_1
                oInvoicePost.SetFields("ANALYSIS_2").GetValue = ANALYSIS_2
                oInvoicePost.SetFields("ANALYSIS_3").GetValue = ANALYSIS_3
            End If

            ' Set the due date from EXCEL load
            ' Only set if known as causes errors.
            If Not DUE_DATE = Nothing Then
                Select Case documentType
                    Case SageDocumentType.INVOICE
                        'NA
                    Case SageDocumentType.SALES_ORDER
                        oInvoicePost.SetFields("DUE_DATE").GetValue = DUE_DATE
                    Case SageDocumentType.PURCHASE_ORDER
                        oInvoicePost.SetFields("due_date").GetValue = DUE_DATE

                    Case Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "LedgerDocument derived enumeration value of " & documentType, 47020, 0, 0)
                        Throw New NotImplementedException(MESSAGE_LOCAL_ENUMERATION_NOT_HANDLED)
                End Select
            End If

            If documentType = SageDocumentType.INVOICE Then
                If SageAccountsSession.GetProductCode() >= 23 Then
                    ' The payment due date is sent only for invoices at product code 23 or above,
                    ' and only when it differs from the default DateTime. Any exception raised by
                    ' the assignment is discarded, so the invoice still posts without the date.
                    If PAYMENT_DUE_DATE <> New DateTime Then
                        Try
                            oInvoicePost.SetFields("PAYMENT_DUE_DATE").GetValue = PAYMENT_DUE_DATE
                        Catch
                            'Ignore
                        End Try
                    End If
                End If
            End If

            ' Set Up customer email
            If SageAccountsSession.GetProductCode() >= 18 Then
                oInvoicePost.SetFields("EMAILED").GetValue = EMAILED
            End If

            ' Set the courier number (added 2016)
            If SageAccountsSession.GetProductCode() >= 20 Then
                ' The number from the Navigator to pass if they are using Courier Link
                oInvoicePost.SetFields("GDN_NUMBER").GetValue = GDN_NUMBER
            End If

            ' Throw a wobbly if there are no lineItems.
            If lineItems.Count = 0 Then
                Throw New RecoverableException("Unexpected error - no invoice lines when posting invoice. Did you attempt to post a invoice with no invoice lines?")
            End If

            ' It is possible that the lineItems and their order can be created without
            ' individually setting the ITEM_NUMBER on each one, but that can be an notional
            ' order defined when the data is initially set up, rather than always at the
            ' time of posting. So, ensure that the ITEM_NUMBER values are set correctly
            ' before posting, so that the order on screen corresponds with the
            ' order in Sage.
            ensureLineItemNumbersAreSetCorrectly()

            For Each invoiceLine As LineItemFunctions.LineItem In lineItems
                addInvoiceItem(oInvoicePost, invoiceLine)
            Next invoiceLine

            ' When Save() returns False the exception is raised before any number is read back.
            ' The rounding and tax steps are then skipped.
            If Not oInvoicePost.Save() Then
                Throw New RecoverableException(SAGE_API_NOT_PROCESSED_INVOICE)
            End If


            ' We need to do this number set after the API save occurs, as Sage allocates the
            ' number in the Save(). As at the start, the value may be 0. The other way
            ' of doing this is in updateTotals - but that causes a recursive call to set
            ' the number against itself! So we have to do it here.

            Select Case documentType
                Case SageDocumentType.INVOICE
                    INVOICE_NUMBER_FOR_INVOICES = oInvoicePost.SetFields("SOP_NUMBER").GetValue
                    ' The integer allocated by the package is converted to its decimal string, for
                    ' example 1042 becomes "1042".
                    INVOICE_NUMBER = INVOICE_NUMBER_FOR_INVOICES
                Case SageDocumentType.SALES_ORDER
                    ORDER_NUMBER = oInvoicePost.SetFields("ORDER_NUMBER").GetValue
                Case Else
                    ' Do nothing
            End Select

            ' Cleanup on post
            oInvoicePost = Nothing

            ' This runs only after the number has been read back from the saved record, because
            ' both fixRoundingError and setTaxValues find the record again by that number. Moving
            ' either call above the Save() or above the read-back would look up number 0 or a
            ' stale value.
            checkRoundingErrors()

            ' The tax totals are rewritten only when at least one line carries an overridden tax
            ' amount. Otherwise the package's own tax calculation from the posted lines stands.
            If anyLineItemTaxAmountIsOverridden() Then
                setTaxValues()
            End If

        End Sub

        ''' <summary>
        ''' This returns False for an empty list.
        ''' </summary>
        Friend Function anyLineItemTaxAmountIsOverridden() As Boolean

            For Each aLineItem In lineItems
                If aLineItem.taxAmountIsOverridden Then
                    Return True
                End If
            Next

            Return False

        End Function

        ''' <summary>
        ''' Numbers follow list order from 0, so three lines get 0, 1 and 2.
        ''' </summary>
        Friend Sub ensureLineItemNumbersAreSetCorrectly()
            Dim i As Integer = 0
            For Each lineItem In Me.lineItems
                lineItem.ITEM_NUMBER = i
                i = i + 1
            Next
        End Sub

        Private Sub addInvoiceItem(ByRef oInvoicePost As Object, theLineItem As LineItemFunctions.LineItem)

            Dim oInvoiceDetail As Object = oInvoicePost.DETAILS.AddNew()

            ' Membership is tested on theInvoiceType, not INVOICE_TYPE_CODE. Only stock types send
            ' a STOCK_CODE.
            If StockInvoiceTypeCodes.Contains(theInvoiceType) Then
                'This field is mandatory. It is not assumed to be entered automatically
                oInvoiceDetail.getFields.getFieldByName("STOCK_CODE").GetValue = theLineItem.STOCK_CODE
            End If

            'Service invoice items need to be given a stock item type of service, regardless of whether stock control is active or not.
            'However most invoice credit journal items should not be treated as services anyway, because that would break the ability
            'to use stock control correctly in relation to credits.
            If theLineItem.lineProduct.isServiceProduct Or Not StockInvoiceTypeCodes.Contains(theInvoiceType) Then
                'Only add service item text on a service line - it breaks the accounts if the lines are stock items
                'and you set service item text for them.
                oInvoiceDetail.ITEM = theLineItem.serviceItemText
            End If

            If theLineItem.DESCRIPTION IsNot Nothing AndAlso theLineItem.DESCRIPTION.Length > 60 Then
                oInvoiceDetail.getFields.getFieldByName("DESCRIPTION").GetValue = theLineItem.DESCRIPTION.Substring(0, 60)
            Else
                oInvoiceDetail.getFields.getFieldByName("DESCRIPTION").GetValue = theLineItem.DESCRIPTION
            End If

            oInvoiceDetail.getFields.getFieldByName("STOCK_UNIT").GetValue = theLineItem.UNIT_OF_SALE
            oInvoiceDetail.getFields.getFieldByName("NOMINAL_CODE").GetValue = theLineItem.NOMINAL_CODE
            oInvoiceDetail.getFields.getFieldByName("TAX_CODE").GetValue = theLineItem.TAX_CODE

            oInvoiceDetail.getFields.getFieldByName("TAX_RATE").GetValue = theLineItem.TAX_RATE

            ' We've ordered X and X have been delivered / despatched.
            oInvoiceDetail.getFields.getFieldByName("QTY_ORDER").GetValue = theLineItem.QTY_ORDER

            oInvoiceDetail.getFields.getFieldByName("QTY_DELIVERED").GetValue = theLineItem.QTY_DELIVERED
            oInvoiceDetail.getFields.getFieldByName("QTY_DESPATCH").GetValue = theLineItem.QTY_DESPATCH
            oInvoiceDetail.getFields.getFieldByName("QTY_INTRASTAT_CONFIRMED").GetValue = theLineItem.QTY_INTRASTAT_CONFIRMED

            ' UNIT_PRICE, FULL_NET_AMOUNT, NET_AMOUNT, TAX_AMOUNT and the four BASE_ values are
            ' all posted as absolute values. DISCOUNT_RATE, ADD_DISC_RATE and DISCOUNT_AMOUNT keep
            ' their sign.
            oInvoiceDetail.getFields.getFieldByName("UNIT_PRICE").GetValue = Math.Abs(theLineItem.UNIT_PRICE)
            oInvoiceDetail.getFields.getFieldByName("STOCK_UNIT").GetValue = theLineItem.UNIT_OF_SALE

            oInvoiceDetail.getFields.getFieldByName("FULL_NET_AMOUNT").GetValue = Math.Abs(theLineItem.FULL_NET_AMOUNT)
            oInvoiceDetail.getFields.getFieldByName("DISCOUNT_RATE").GetValue = theLineItem.DISCOUNT_RATE
            oInvoiceDetail.getFields.getFieldByName("ADD_DISC_RATE").setValue = theLineItem.ADD_DISC_RATE
            oInvoiceDetail.getFields.getFieldByName("DISCOUNT_AMOUNT").GetValue = theLineItem.DISCOUNT_AMOUNT
            oInvoiceDetail.getFields.getFieldByName("NET_AMOUNT").GetValue = Math.Abs(theLineItem.NET_AMOUNT)
            oInvoiceDetail.getFields.getFieldByName("TAX_AMOUNT").GetValue = Math.Abs(theLineItem.TAX_AMOUNT)
            oInvoiceDetail.getFields.getFieldByName("DEPT_NUMBER").GetValue = theLineItem.DEPT_NUMBER

            If theLineItem.DUE_DATE <> Nothing Then
                Select Case documentType
                    Case SageDocumentType.INVOICE
                        'NA
                    Case SageDocumentType.SALES_ORDER
                        oInvoiceDetail.getFields.getFieldByName("due_date").GetValue = theLineItem.DUE_DATE
                    Case SageDocumentType.PURCHASE_ORDER
                        oInvoiceDetail.getFields.getFieldByName("due_date").GetValue = theLineItem.DUE_DATE

                    Case Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "LedgerDocument derived enumeration value of " & documentType, 47021, 0, 0)
                        Throw New NotImplementedException(MESSAGE_LOCAL_ENUMERATION_NOT_HANDLED)
                End Select
            End If

            oInvoiceDetail.getFields.getFieldByName("BASE_NET").GetValue = Math.Abs(theLineItem.BASE_NET)
            oInvoiceDetail.getFields.getFieldByName("BASE_TAX").GetValue = Math.Abs(theLineItem.BASE_TAX)
            oInvoiceDetail.getFields.getFieldByName("BASE_NETVALUE_DISCOUNT").GetValue = Math.Abs(theLineItem.BASE_NETVALUE_DISCOUNT)
            oInvoiceDetail.getFields.getFieldByName("BASE_FULL_NET").GetValue = Math.Abs(theLineItem.BASE_FULL_NET)

            oInvoiceDetail.getFields.getFieldByName("EXT_ORDER_REF").GetValue = theLineItem.EXT_ORDER_REF
            oInvoiceDetail.getFields.getFieldByName("EXT_ORDER_LINE_REF").GetValue = theLineItem.EXT_ORDER_LINE_REF

            ' This is to avoid rounding errors on things like 2651.85 (NET) at 2% of 2056 Base_net
            If theLineItem.taxAmountIsOverridden Then
                oInvoiceDetail.getFields.getFieldByName("OVERRIDE_TAX_AMOUNT").GetValue = 1
            End If

            ' Need to do this here as we have the NET_AMOUNT inserted before
            If theLineItem.lineProduct.isServiceProduct Or Not StockInvoiceTypeCodes.Contains(theInvoiceType) Then
                oInvoiceDetail.getFields.getFieldByName("ITEM_TYPE").GetValue = Constants.SdoStockItemType.sdoServiceItem
            Else
                oInvoiceDetail.getFields.getFieldByName("ITEM_TYPE").GetValue = Constants.SdoStockItemType.sdoStockItem
            End If

            ' Only used for comment items
            If Not theLineItem.lineProduct.isServiceProduct Then
                oInvoiceDetail.getFields.getFieldByName("COMMENT_1").GetValue = theLineItem.COMMENT_1
            End If

            oInvoiceDetail.getFields.getFieldByName("COMMENT_2").GetValue = theLineItem.COMMENT_2
            oInvoiceDetail.getFields.getFieldByName("PROJECT_ID").GetValue = theLineItem.PROJECT_ID
            oInvoiceDetail.getFields.getFieldByName("JOB_REFERENCE").GetValue = theLineItem.JOB_REFERENCE

            Select Case documentType
                Case SageDocumentType.INVOICE, SageDocumentType.PURCHASE_ORDER
                    oInvoiceDetail.getFields.getFieldByName("FUND_NUMBER").GetValue = theLineItem.FUND_NUMBER

                Case Else
                    ' Nothing!
            End Select

            ' We do have to take care with these to ensure that we are not allowation a value
            ' too long which can cause a crash
            If documentType = SageDocumentType.SALES_ORDER Then
                ' For sales orders EXT_ORDER_REF is written a second time, capped at 30
                ' characters. This later value replaces the uncapped one set above.
                oInvoiceDetail.getFields.getFieldByName("EXT_ORDER_REF").GetValue = DataHelpers.TruncateText(theLineItem.EXT_ORDER_REF, 30)
                oInvoiceDetail.getFields.getFieldByName("EXT_ORDER_LINE_REF").GetValue = theLineItem.EXT_ORDER_LINE_REF
            End If

            ' We should pass in the INT 1 if we want a credit note to
            ' be marked as negative or the value is smaller than zero negative.
            If SageAccountsSession.GetProductCode() >= 24 And documentType = SageDocumentType.INVOICE And (theLineItem.NET_AMOUNT < 0 Or theLineItem.IS_NEGATIVE_LINE = 1) Then
                oInvoiceDetail.getFields("IS_NEGATIVE_LINE").GetValue = 1
            End If

            oInvoiceDetail = Nothing

        End Sub

        ''' <summary>
        ''' This rewrites the stored net and tax values with this document's totals after the
        ''' package has recalculated tax. It maps NET_VALUE to BASE_TOT_NET and NET_BASE to
        ''' ITEMS_NET. Every failure is only logged, so createInvoice still completes normally.
        ''' </summary>
        Private Sub setTaxValues()

            Dim vatRecordNumber As Integer = -1

            Dim recordName As String = Nothing
            Dim recordNumberFieldName As String = Nothing
            Dim sageRecord As Object

            Select Case documentType

                Case SageDocumentType.INVOICE

                    vatRecordNumber = INVOICE_NUMBER_FOR_INVOICES
                    recordName = "Invoice"
                    recordNumberFieldName = "SOP_NUMBER"

                Case SageDocumentType.SALES_ORDER

                    ' ORDER_NUMBER is a String converted implicitly to Integer. A non-numeric
                    ' order number raises InvalidCastException here.
                    vatRecordNumber = ORDER_NUMBER
                    recordName = "OrderQuotes"
                    recordNumberFieldName = "ORDER_NUMBER"

                Case SageDocumentType.PURCHASE_ORDER

                    ' No VAT at the moment for the PO doesn't save it
                    Exit Sub

                Case Else
                    Exit Sub
            End Select

            sageRecord = SageAccountsSession.GetHandle(False, False).Find(recordName)
            sageRecord.getFields.getFieldByName(recordNumberFieldName).GetValue = vatRecordNumber
            If sageRecord.Update(False) Then
                ' The totals are written only when both the record load and CalculateTax succeed.
                ' Each failing step logs its own warning.
                If sageRecord.CalculateTax() Then
                    sageRecord.getFields("NET_VALUE").GetValue = BASE_TOT_NET
                    sageRecord.getFields("VAT_VALUE").GetValue = BASE_TOT_TAX
                    sageRecord.getFields("NET_BASE").GetValue = ITEMS_NET
                    sageRecord.getFields("VAT_BASE").GetValue = ITEMS_TAX
                    sageRecord.getFields("GROSS_BASE").GetValue = ITEMS_NET + ITEMS_TAX

                    If Not sageRecord.Update() Then
                        ' We are better off presenting the warning so that the entry can be be corrected
                        ' in Sage and then the next stage taken.
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Call of UPDATE on Sage for " & recordName & " failed to update Sage. This is a warning condition as Calculate Tax function not available and attempt to set value has failed. It may be that you need to make a small change to the vat value in Sage.", 0, 0, 0)
                    End If
                Else
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Call of UPDATE on Sage for " & recordName & " after doing Calculate Tax did not succeed", 0, 0, 0)
                End If
            Else
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "Call of UPDATE on Sage for " & recordName & " did not succeed", 0, 0, 0)
            End If

            sageRecord = Nothing

        End Sub


        ''' <summary>
        ''' If the invoice is short of 1 penny in section detail then go to the section detail
        ''' and correct the value on the affected line.
        ''' </summary>
        Private Sub checkRoundingErrors()
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, "About to check any rounding errors", 22007, 0, 0)

            ' Firstly now scan totals to see if any diffrences crept in. Note
            ' it currently overides exact amounts due to foreign exchange.
            For Each aLineItem As LineItemFunctions.LineItem In lineItems
                If aLineItem.hasRoundingError Then

                    Dim invoiceNumber As Integer = -1

                    Select Case documentType
                        Case SageDocumentType.INVOICE
                            invoiceNumber = INVOICE_NUMBER_FOR_INVOICES
                        Case SageDocumentType.SALES_ORDER
                            invoiceNumber = ORDER_NUMBER
                        Case SageDocumentType.PURCHASE_ORDER
                        Case Else
                            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "LedgerDocument derived enumeration value of " & documentType, 47026, 0, 0)
                            Throw New NotImplementedException(MESSAGE_LOCAL_ENUMERATION_NOT_HANDLED)
                    End Select

                    fixRoundingError(invoiceNumber, aLineItem.ITEM_NUMBER, aLineItem.BASE_FULL_NET)

                End If

            Next

        End Sub

        ''' <summary>
        ''' In spite of adjustment carried out in the app prior to inserting invoices into Sage, there
        ''' remain some cases where a penny is one curency is lost or gained in conversion to
        ''' the currency used into records, giving the Save() function problems due to a rounding
        ''' error.
        ''' </summary>
        Private Sub fixRoundingError(invoiceNumber As Integer, lineNumber As Integer, correctFullNetAmount As Double)

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Found rounding error on this line at ITEM_NUMBER ", 22008, 0, 0)

            ' Let's now fix it. Fix the BASE_FULL_NET value on the matching line.
            Dim availableLines As Object
            Dim recordTypeAsString As String = Nothing
            Dim documentNumberFieldName As String = Nothing

            Select Case documentType
                Case SageDocumentType.INVOICE
                    recordTypeAsString = "Invoice"
                    documentNumberFieldName = "SOP_NUMBER"
                Case SageDocumentType.SALES_ORDER
                    recordTypeAsString = "OrderQuotes"
                    documentNumberFieldName = "ORDER_NUMBER"
            End Select

            Dim sageRecord As Object = SageAccountsSession.GetHandle(False, False).Find(recordTypeAsString)
            sageRecord.getFields.getFieldByName(documentNumberFieldName).GetValue = invoiceNumber
            If sageRecord.Update(False) Then
                availableLines = sageRecord.DETAILS
                availableLines.MoveFirst()
                ' The first detail is tested before MoveNext is called. createInvoice never posts
                ' a document without lines, so at least one detail exists.
                Do
                    If availableLines.getFields.getFieldByName("ITEM_NUMBER").GetValue = lineNumber Then

                        ' Update the value
                        availableLines.getFields.getFieldByName("BASE_FULL_NET").GetValue = correctFullNetAmount

                        ' We don't need to save the invoice and the details, just the
                        ' detail line, so do the update here and exit.
                        availableLines.update(availableLines.ItemIndex)
                        Exit Do
                    End If
                Loop Until Not availableLines.MoveNext
                availableLines = Nothing
            End If

            sageRecord = Nothing

        End Sub

        ' 1 - For every line with the same Sage stock category id other than this one, add the quantity ordered on that line to the running total.
        ' 2 - Return the running total of other lines for the same sage stock category id as this one.
        ' Note that the min and max values for amount are not considered here, because they are done in the SQL query.
        Friend Function getTotalQuantityOfOtherLines(aLineItem As LineItemFunctions.LineItem) As Decimal
            Dim quantityOfOtherLines As Decimal = 0
            If Not AdvantageCommonCode.Licencing.Licence.getLicence Is Nothing AndAlso AdvantageCommonCode.Licencing.Licence.getLicence.isOperationLicensed(AdvantageCommonCode.Licencing.Operation.getOperationById(AdvantageCommonCode.Licencing.OperationId.category_based_discounting)) Then
                Dim stockCode As String = aLineItem.STOCK_CODE
                Dim stockCategoryId As Short = ProductFunctions.StockCategory.getStockCategoryId(aLineItem.STOCK_CODE)

                If Not String.IsNullOrEmpty(stockCode) AndAlso stockCategoryId > 0 Then
                    For Each otherLine As LineItemFunctions.LineItem In lineItems
                        If Not otherLine.Equals(aLineItem) Then
                            If otherLine.isOfStockCategory(stockCategoryId) Then
                                quantityOfOtherLines = quantityOfOtherLines + otherLine.QTY_ORDER
                            End If
                        End If
                    Next
                End If
            End If
            Return quantityOfOtherLines
        End Function


        Friend Function getDiscount(theProduct As ProductFunctions.ProductCode, quantity As Decimal, aLineItem As LineItemFunctions.LineItem, unitPrice As Decimal) As PriceFunctions.PriceCalculation

            ' With no product the caller gets a NullReferenceException carrying a message, not a
            ' Nothing result.
            If theProduct Is Nothing Then
                Throw New NullReferenceException("This information is for products or services in Sage, and an attempt has been made to obtain details for a non existent item.")
            End If

            Dim accountType As Constants.AccountType = getAccountType()

            Dim quantityOfOtherLines = getTotalQuantityOfOtherLines(aLineItem)
            ' Math.Round on a Decimal rounds half to even. For example 1.005 becomes 1.00 and
            ' 1.015 becomes 1.02 before pricing.
            Dim boundedQuantity As Decimal = Math.Round(quantity, 2)

            Return New PriceFunctions.PriceCalculation(accountType, theProduct, ACCOUNT_REF, boundedQuantity, unitPrice, Nothing, Nothing, quantityOfOtherLines)
        End Function

        ' For each line with both of:
        ' 1 - the same stock category as aLineItem; and 
        ' 2 - quantity :- min < COUNT (same item type line quantity order; any date) < max . 
        ' Set current quantity to 0 and the value to current total.
        Friend Sub applyAdditionalDiscounts(line As LineItemFunctions.LineItem)

            ' Nothing happens unless category-based discounting is licensed. Special products are
            ' skipped entirely.
            If Not AdvantageCommonCode.Licencing.Licence.getLicence Is Nothing AndAlso AdvantageCommonCode.Licencing.Licence.getLicence.isOperationLicensed(AdvantageCommonCode.Licencing.Operation.getOperationById(AdvantageCommonCode.Licencing.OperationId.category_based_discounting)) Then
                If Not ProductFunctions.ProductCode.isSpecialProduct(line.STOCK_CODE) Then
                    Dim stockCategoryId As Short = ProductFunctions.StockCategory.getStockCategoryId(line.STOCK_CODE)
                    Dim linesOfThisCategory As IEnumerable(Of LineItemFunctions.LineItem) = lineItems.Where(Function(otherLine) otherLine.isOfStockCategory(stockCategoryId)).ToList()

                    For Each lineOfThisCategory As LineItemFunctions.LineItem In linesOfThisCategory
                        Dim quantityOfOtherLines = getTotalQuantityOfOtherLines(lineOfThisCategory)
                        lineOfThisCategory.updateAdditionalDiscounts(getAccountType(), ACCOUNT_REF, quantityOfOtherLines)
                    Next
                End If
            End If

        End Sub

        '''
        ''' Adds a new line to a LedgerDocument
        '''
        Friend Function addNewLineItemData(theCustomer As CustomerFunctions.Customer, theSupplier As SupplierFunctions.SupplierCode, parentDocumentDueDate As DateTime, headerProjectId As Integer, headerCostCodeId As Integer) As LineItemFunctions.LineItem

            Dim newLineItem As LineItemFunctions.LineItem = Nothing

            'Step 2 - add the line item and view data.
            Select Case documentType

                Case SageDocumentType.INVOICE, SageDocumentType.SALES_ORDER

                    If Not theCustomer Is Nothing Then ACCOUNT_REF = theCustomer.ACCOUNT_REF

                    newLineItem = New LineItemFunctions.LineItem(Me, theCustomer)

                Case SageDocumentType.PURCHASE_ORDER

                    If Not theSupplier Is Nothing Then ACCOUNT_REF = theSupplier.ACCOUNT_REF

                    newLineItem = New LineItemFunctions.LineItem(Me, theSupplier)
                    If Not theSupplier Is Nothing Then newLineItem.DEPT_NUMBER = theSupplier.DEPT_NUMBER

                    ' Only purchase order lines inherit a due date, and only when it is not the
                    ' default DateTime.
                    If Not parentDocumentDueDate = Nothing Then
                        newLineItem.DUE_DATE = parentDocumentDueDate
                    End If
                Case Else
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "LedgerDocument derived enumeration value of " & documentType, 47022, 0, 0)
                    Throw New NotImplementedException(MESSAGE_LOCAL_ENUMERATION_NOT_HANDLED)
            End Select

            'NB This should be set within the line creation function, not here.
            newLineItem.PROJECT_ID = headerProjectId
            newLineItem.COST_CODE_ID = headerCostCodeId

            lineItems.Add(newLineItem)
            Return newLineItem
        End Function

        ''' <summary>
        ''' STATUS becomes 2. If any line has deliveries it becomes 6 when something is still
        ''' outstanding, or 8 when nothing is. For example, 10 ordered with 4 delivered sets
        ''' despatch and allocated to 6 and gives 6. Over-delivery gives a negative quantity, and
        ''' that line does not count as outstanding.
        ''' </summary>
        Friend Sub placeOnOrder()
            STATUS = 2
            Dim quantityToDespatch As Decimal

            Dim anyDespatchLinesRemain As Boolean = False
            Dim anyDozeThrough As Boolean = False

            For Each aLineItem As LineItemFunctions.LineItem In Me.lineItems

                quantityToDespatch = aLineItem.QTY_ORDER - aLineItem.QTY_DELIVERED

                aLineItem.QTY_ALLOCATED = quantityToDespatch
                aLineItem.QTY_DESPATCH = quantityToDespatch

                If aLineItem.QTY_DELIVERED > 0 Then anyDozeThrough = True
                If quantityToDespatch > 0 Then anyDespatchLinesRemain = True
            Next

            If anyDozeThrough Then
                If anyDespatchLinesRemain Then
                    STATUS = 6
                Else
                    STATUS = 8  'this is some very weird setup, I don't think it occurs in sage.
                End If
            End If

            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "9. Status value of " & STATUS, 47010, 0, 0)

        End Sub

        Protected Sub cloneSharedProperties(instanceToClone As LedgerDocument)

            Me.documentType = instanceToClone.documentType
            Me.theInvoiceSourceId = instanceToClone.theInvoiceSourceId

            Me.theInvoiceSubType = instanceToClone.theInvoiceSubType

            Me.theInvoiceType = instanceToClone.theInvoiceType

            Me.id = instanceToClone.id
            Me.memorisedName = instanceToClone.memorisedName
            Me.ACCOUNT_REF = instanceToClone.ACCOUNT_REF
            Me.ADDRESS_1 = instanceToClone.ADDRESS_1
            Me.ADDRESS_2 = instanceToClone.ADDRESS_2
            Me.ADDRESS_3 = instanceToClone.ADDRESS_3
            Me.ADDRESS_4 = instanceToClone.ADDRESS_4
            Me.ADDRESS_5 = instanceToClone.ADDRESS_5
            Me.AMOUNT_PREPAID = instanceToClone.AMOUNT_PREPAID
            Me.ANALYSIS_1 = instanceToClone.ANALYSIS_1
            Me.ANALYSIS_2 = instanceToClone.ANALYSIS_2
            Me.ANALYSIS_3 = instanceToClone.ANALYSIS_3
            Me.BANK_CODE = instanceToClone.BANK_CODE
            Me.BASE_AMOUNT_PAID = instanceToClone.BASE_AMOUNT_PAID
            Me.BASE_CARR_NET = instanceToClone.BASE_CARR_NET
            Me.BASE_CARR_TAX = instanceToClone.BASE_CARR_TAX
            Me.BASE_NETVALUE_DISCOUNT = instanceToClone.BASE_NETVALUE_DISCOUNT
            Me.BASE_SETT_DISC_RATE = instanceToClone.BASE_SETT_DISC_RATE
            Me.BASE_TOT_NET = instanceToClone.BASE_TOT_NET
            Me.BASE_TOT_TAX = instanceToClone.BASE_TOT_TAX
            Me.CARR_DEPT_NUMBER = instanceToClone.CARR_DEPT_NUMBER
            Me.CARR_NET = instanceToClone.CARR_NET
            Me.CARR_NOM_CODE = instanceToClone.CARR_NOM_CODE
            Me.CARR_TAX = instanceToClone.CARR_TAX
            Me.CARR_TAX_CODE = instanceToClone.CARR_TAX_CODE
            Me.CONSIGNMENT_REF = instanceToClone.CONSIGNMENT_REF
            Me.CONTACT_NAME = instanceToClone.CONTACT_NAME
            Me.COURIER = instanceToClone.COURIER
            Me.CURRENCYID = instanceToClone.CURRENCYID
            Me.CURRENCY_USED = instanceToClone.CURRENCY_USED
            Me.CUST_DISC_RATE = instanceToClone.CUST_DISC_RATE
            Me.CUST_ORDER_NUMBER = instanceToClone.CUST_ORDER_NUMBER
            Me.CUST_TEL_NUMBER = instanceToClone.CUST_TEL_NUMBER
            Me.DEF_TAX_CODE = instanceToClone.DEF_TAX_CODE
            Me.DEL_ADDRESS_1 = instanceToClone.DEL_ADDRESS_1
            Me.DEL_ADDRESS_2 = instanceToClone.DEL_ADDRESS_2
            Me.DEL_ADDRESS_3 = instanceToClone.DEL_ADDRESS_3
            Me.DEL_ADDRESS_4 = instanceToClone.DEL_ADDRESS_4
            Me.DEL_ADDRESS_5 = instanceToClone.DEL_ADDRESS_5
            Me.DELETED_FLAG = instanceToClone.DELETED_FLAG
            Me.DELIVERY_NAME = instanceToClone.DELIVERY_NAME
            Me.DISCOUNT_COMMENT1 = instanceToClone.DISCOUNT_COMMENT1
            Me.DISCOUNT_COMMENT2 = instanceToClone.DISCOUNT_COMMENT2
            Me.DISCOUNT_TYPE = instanceToClone.DISCOUNT_TYPE
            Me.DUNS_NUMBER = instanceToClone.DUNS_NUMBER
            Me.EMAILED = instanceToClone.EMAILED
            Me.EURO_GROSS = instanceToClone.EURO_GROSS
            Me.EURO_RATE = instanceToClone.EURO_RATE
            Me.EXTERNAL_USAGE = instanceToClone.EXTERNAL_USAGE
            Me.FIRST_ITEM = instanceToClone.FIRST_ITEM
            Me.FOREIGN_GROSS = instanceToClone.FOREIGN_GROSS
            Me.FOREIGN_RATE = instanceToClone.FOREIGN_RATE
            Me.GDN_NUMBER = instanceToClone.GDN_NUMBER
            Me.GLOBAL_DEPT_NUMBER = instanceToClone.GLOBAL_DEPT_NUMBER
            Me.GLOBAL_DETAILS = instanceToClone.GLOBAL_DETAILS
            Me.GLOBAL_NOM_CODE = instanceToClone.GLOBAL_NOM_CODE
            Me.GLOBAL_TAX_CODE = instanceToClone.GLOBAL_TAX_CODE
            Me.INTRASTAT_STATUS = instanceToClone.INTRASTAT_STATUS
            Me.INVOICE_DATE = instanceToClone.INVOICE_DATE
            Me.INVOICE_NUMBER_FOR_INVOICES = instanceToClone.INVOICE_NUMBER_FOR_INVOICES
            Me.INVOICE_NUMBER = instanceToClone.INVOICE_NUMBER
            Me.INVOICE_TYPE_CODE = instanceToClone.INVOICE_TYPE_CODE
            Me.ITEMS_NET = instanceToClone.ITEMS_NET
            Me.ITEMS_TAX = instanceToClone.ITEMS_TAX
            Me.LAST_NETVALUE_DISCOUNT = instanceToClone.LAST_NETVALUE_DISCOUNT
            Me.LAST_UPDATED = instanceToClone.LAST_UPDATED
            Me.NAME = instanceToClone.NAME
            Me.NETVALUE_DESCRIPTION = instanceToClone.NETVALUE_DESCRIPTION
            Me.NETVALUE_DISCOUNT = instanceToClone.NETVALUE_DISCOUNT
            Me.NETVALUE_DISCOUNT_PERCENT = instanceToClone.NETVALUE_DISCOUNT_PERCENT
            Me.NOTES_1 = instanceToClone.NOTES_1
            Me.NOTES_2 = instanceToClone.NOTES_2
            Me.NOTES_3 = instanceToClone.NOTES_3
            Me.ORDER_DATE = instanceToClone.ORDER_DATE
            Me.ORDER_NUMBER = instanceToClone.ORDER_NUMBER
            Me.ORDER_TYPE = instanceToClone.ORDER_TYPE
            Me.PAYMENT_REF = instanceToClone.PAYMENT_REF
            Me.PAYMENT_DUE_DATE = instanceToClone.PAYMENT_DUE_DATE
            Me.PAYMENT_TAX_CODE = instanceToClone.PAYMENT_TAX_CODE
            Me.PAYMENT_TYPE = instanceToClone.PAYMENT_TYPE
            Me.POSTED_CODE = instanceToClone.POSTED_CODE
            Me.PRACTICE_SOLUTIONS_REFN = instanceToClone.PRACTICE_SOLUTIONS_REFN
            Me.PRINTED_CODE = instanceToClone.PRINTED_CODE
            Me.QUOTE_EXPIRY = instanceToClone.QUOTE_EXPIRY
            Me.QUOTE_STATUS = instanceToClone.QUOTE_STATUS
            Me.RECORD_CREATE_DATE = instanceToClone.RECORD_CREATE_DATE
            Me.RECORD_DELETED = instanceToClone.RECORD_DELETED
            Me.RECORD_MODIFY_DATE = instanceToClone.RECORD_MODIFY_DATE
            Me.RECURRING_REFERENCE = instanceToClone.RECURRING_REFERENCE
            Me.SEND_VIA_EMAIL = instanceToClone.SEND_VIA_EMAIL
            Me.SETTLEMENT_DISC_RATE = instanceToClone.SETTLEMENT_DISC_RATE
            Me.SETTLEMENT_DUE_DAYS = instanceToClone.SETTLEMENT_DUE_DAYS
            Me.STATUS = instanceToClone.STATUS
            Me.TAKEN_BY = instanceToClone.TAKEN_BY
            Me.TOTAL_BYTES = instanceToClone.TOTAL_BYTES
            Me.UNALLOCATED_NETVALUE_DISCOUNT = instanceToClone.UNALLOCATED_NETVALUE_DISCOUNT

            'Some properties which are very similar Are given across many tables, but are not keys for them
            Me.grossTotal = instanceToClone.grossTotal
            Me.baseGrossTotal = instanceToClone.baseGrossTotal
            Me.description = instanceToClone.description
            Me.COST_CODE_ID = instanceToClone.COST_CODE_ID
            Me.DELIVERY_DATE = instanceToClone.DELIVERY_DATE
            Me.DUE_DATE = instanceToClone.DUE_DATE
            Me.PAYMENT_DUE_DATE = instanceToClone.PAYMENT_DUE_DATE
            Me.PROJECT_ID = instanceToClone.PROJECT_ID
            Me.SUPP_DISC_RATE = instanceToClone.SUPP_DISC_RATE
            Me.SUPP_ORDER_NUMBER = instanceToClone.SUPP_ORDER_NUMBER
            Me.SUPP_TEL_NUMBER = instanceToClone.SUPP_TEL_NUMBER

            'Some properties which are not available in internet supplied data
            Me.DEL_ADDRESS_CONTACT = instanceToClone.DEL_ADDRESS_CONTACT
            Me.DEL_ADDRESS_TELEPHONE = instanceToClone.DEL_ADDRESS_TELEPHONE
            Me.DEL_ADDRESS_TELEPHONE2 = instanceToClone.DEL_ADDRESS_TELEPHONE2
            Me.DEL_ADDRESS_EMAIL = instanceToClone.DEL_ADDRESS_EMAIL

            Me.RecordNumber = instanceToClone.RecordNumber
            Me.fullyLoaded = instanceToClone.fullyLoaded

            ' Lines are cloned and re-pointed at the new document.
            Me.lineItems = New List(Of LineItemFunctions.LineItem)
            For Each oldLineItem As LineItemFunctions.LineItem In instanceToClone.lineItems
                Me.lineItems.Add(oldLineItem.Clone())
                lineItems.Last.parentDocument = Me
            Next

            ' lineItemsDeleted is assigned, not copied, so both documents share one list.
            ' dueDateWasSuppliedInImportFile is not copied and stays False on the clone.
            Me.lineItemsDeleted = instanceToClone.lineItemsDeleted
            Me.poVersion = instanceToClone.poVersion
            Me.selected = instanceToClone.selected
            ' documents and targetCustomerEmailIds are deep-cloned only when present. Otherwise
            ' this instance keeps its own values.
            If Not instanceToClone.documents Is Nothing Then Me.documents = DataHelpers.DeepClone(Of List(Of AttachedDocument))(instanceToClone.documents)
            If Not instanceToClone.targetCustomerEmailIds Is Nothing Then Me.targetCustomerEmailIds = DataHelpers.DeepClone(Of List(Of Integer))(instanceToClone.targetCustomerEmailIds)
            Me.deliveryInvoiced = instanceToClone.deliveryInvoiced
            Me.carriageDeliveryId = instanceToClone.carriageDeliveryId
            Me.categoryDiscountsApply = instanceToClone.categoryDiscountsApply
            Me.foreignRateNotSupplied = instanceToClone.foreignRateNotSupplied

        End Sub

        Public MustOverride Function Clone() As Object Implements ICloneable.Clone

    End Class

#End Region

    ''' <summary>
    ''' Most of the Select blocks in this module log and throw for None.
    ''' </summary>
    Public Enum SageDocumentType
        INVOICE = 0
        SALES_ORDER = 1
        PURCHASE_ORDER = 2
        CREDIT = 3
        SINGLE_NOMINAL_TRANSACTION = 4
        PURCHASE_INVOICE = 5
        None = 99
    End Enum

End Module
