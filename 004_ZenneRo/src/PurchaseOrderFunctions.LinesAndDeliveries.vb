' Manages a purchase order's line items, deliveries and audit trail, and exports orders as CSV
' rows. A new item is either repriced into the order's currency or priced from the supplier's
' buying price list, then merged into an existing line with the same stock code or appended, after
' which the order totals are recalculated. recordDelivery changes line quantities, allocation and
' prices from each delivery line, appends the delivery, and uses hasOutstandingItems to move the
' order to a partially received, fully received or payment status. getCsvHeaderRow and toCsv must
' emit the same columns in the same order for each PurchaseOrderFileType. Clone copies the header
' fields and deep-copies the line items, pointing each copied line at the new order.
Imports System.Text
Imports AdvantageCommonCode

Partial Module PurchaseOrderFunctions

    Partial Public Class PurchaseOrder
        Inherits LedgerDocument

        ''' <summary>
        ''' Creates the authorisations list on first use, so audit lines can be appended to an order
        ''' that was loaded without any.
        ''' </summary>
        Friend Sub addStatusAuditLine(ByVal auditStatusLine As PurchaseOrderAuthorisation)
            If Me.authorisations Is Nothing Then
                Me.authorisations = New List(Of PurchaseOrderAuthorisation)
            End If

            Me.authorisations.Add(auditStatusLine)
        End Sub

        ''' <summary>
        ''' Picks a status from delivery history alone. With no deliveries it returns authorised.
        ''' With at least one delivery it returns fully received when orderComplete is set and
        ''' partially received otherwise.
        ''' </summary>
        Friend Function getPoStatePriorToCancellation() As String
            Dim newStatus As String = CONSTANT_PO_STATUS_AUTHORISED
            If Me.deliveries IsNot Nothing AndAlso Me.deliveries.Count > 0 Then
                If Me.orderComplete Then
                    newStatus = CONSTANT_PO_STATUS_FULLY_RECEIVED
                Else
                    newStatus = CONSTANT_PO_STATUS_PARTIALLY_RECEIVED
                End If
            Else
                newStatus = CONSTANT_PO_STATUS_AUTHORISED
            End If
            Return newStatus
        End Function

        ''' <summary>
        ''' Sets the back-reference to this order before calculateInvoiceTotals runs, so the new
        ''' line is counted in the order totals straight away.
        ''' </summary>
        Friend Sub addLineItem(ByVal theLineItem As LineItem)
            Me.lineItems.Add(theLineItem)
            theLineItem.parentDocument = Me
            Me.calculateInvoiceTotals()
        End Sub

        ''' <summary>
        ''' Special products and overridden prices keep their own price, converted from the original
        ''' currency into the order's currency. All other items are repriced from the buying price
        ''' list for this supplier and quantity. The item is then merged into a matching line or
        ''' appended.
        ''' </summary>
        Friend Sub addLineItemWithPossibleCurrencyDifferenceAddToExistingLineItemIfPossible(ByVal item As LineItem, originalCurrencyId As Integer,
                                                                          Optional isPriceOverridden As Boolean = False,
                                                                          Optional doNotAddZeroValueLineItems As Boolean = False)
            ' Or does not short-circuit, so isSpecialProduct is called even when the price is
            ' overridden.
            If ProductCode.isSpecialProduct(item.STOCK_CODE) Or isPriceOverridden Then
                Dim oldExchangeRate As Decimal = Currency.getCurrencyById(originalCurrencyId).EXCHANGE_RATE
                Dim correctExchangeRate As Decimal = Currency.getCurrencyById(Me.CURRENCYID).EXCHANGE_RATE
                ' Divides by the old rate and multiplies by the order's rate. For example, 100.00
                ' at an old rate of 1.25 and an order rate of 1.0 gives 100 / 1.25 * 1 = 80.00.
                ' Each field is rounded to 2 places on its own. An old rate of zero makes Decimal
                ' division throw DivideByZeroException.
                item.FULL_NET_AMOUNT = Math.Round(item.FULL_NET_AMOUNT / oldExchangeRate * correctExchangeRate, 2)
                item.UNIT_PRICE = Math.Round(item.UNIT_PRICE / oldExchangeRate * correctExchangeRate, 2)
            Else
                ' Prices one order at the line's QTY_ORDER, so quantity breaks in the price list
                ' apply. The discount comes from the calculation and the additional discount rate
                ' is reset to 0.
                Dim prices As PriceFunctions.PriceCalculation = PriceFunctions.PriceListCache.calculateBuyingPrice(Constants.ConnectionMode.BASIC, 1, item.STOCK_CODE, item.supplierAccountRef, item.QTY_ORDER, Nothing)
                item.FULL_NET_AMOUNT = prices.getFullNetAmount()
                item.DISCOUNT_AMOUNT = prices.getSaleDiscountValue()
                item.ADD_DISC_RATE = 0
                item.UNIT_PRICE = prices.getUnitPrice()
            End If

            ' Net must be recomputed after the price fields change and before merging, so an
            ' appended line carries the right net amount.
            item.updateNetAmount()

            ' A zero unit price is dropped only when the caller asks for it. Otherwise the item is
            ' merged into an existing line when addToExistingProductLineItem allows it, and
            ' appended if not.
            If Not (item.UNIT_PRICE = 0 And doNotAddZeroValueLineItems) Then
                If Not Me.addToExistingProductLineItem(item) Then
                    Me.addLineItem(item)
                End If
            End If
        End Sub

        ''' <summary>
        ''' A case-insensitive match on description wins at once and ends the search. Failing that,
        ''' the last address with addressType 2 is used. For [type 2 A, type 2 B] index 1 is chosen;
        ''' for [type 2 A, "MAIN"] with default "Main", index 1 is chosen. With no candidate, the
        ''' delivery fields are left unchanged.
        ''' </summary>
        Friend Sub fillOutDeliveryAddress(ByVal possibleAddresses As List(Of AddressFunctions.SageAddress), defaultDeliveryAddressName As String)
            Dim addressIndexNumberToUse As Integer = -1

            For addressIndexCounter As Integer = 0 To possibleAddresses.Count - 1

                If possibleAddresses(addressIndexCounter).description.ToUpper = defaultDeliveryAddressName.ToUpper Then
                    addressIndexNumberToUse = addressIndexCounter
                    Exit For
                ElseIf possibleAddresses(addressIndexCounter).addressType = 2 Then
                    addressIndexNumberToUse = addressIndexCounter
                End If

            Next

            If addressIndexNumberToUse >= 0 Then
                Me.DELIVERY_NAME = possibleAddresses(addressIndexNumberToUse).name
                Me.DEL_ADDRESS_1 = possibleAddresses(addressIndexNumberToUse).addressLine1
                Me.DEL_ADDRESS_2 = possibleAddresses(addressIndexNumberToUse).addressLine2
                Me.DEL_ADDRESS_3 = possibleAddresses(addressIndexNumberToUse).addressLine3
                Me.DEL_ADDRESS_4 = possibleAddresses(addressIndexNumberToUse).addressLine4
                Me.DEL_ADDRESS_5 = possibleAddresses(addressIndexNumberToUse).addressLine5
            End If

        End Sub

        ''' <summary>
        ''' Only non-service products are merged, and only into the first line with the same stock
        ''' code. Just the quantity is added: existing qty 3 plus incoming 2 gives 5, and the
        ''' existing line keeps its own price. Returning False tells the caller to append the item
        ''' as a new line.
        ''' </summary>
        Friend Function addToExistingProductLineItem(ByVal item As LineItem) As Boolean
            Dim returnVal As Boolean = False

            If item.lineProduct.isServiceProduct = False Then
                For Each lineItem In Me.lineItems
                    If lineItem.STOCK_CODE = item.STOCK_CODE Then
                        lineItem.QTY_ORDER += item.QTY_ORDER
                        lineItem.updateNetAmount()
                        returnVal = True
                        Exit For
                    End If
                Next
            End If

            Return returnVal
        End Function

        ''' <summary>
        ''' Column order here must match toCsv for each file type. For mapDeliveryNotesList the
        ''' header is Order Number, Order Date, Due Date, Raised By, Approver/s, Status, Invoice
        ''' Number, Supplier Account, Supplier Name, Product Code, Description, Qty Ordered, Qty
        ''' Received. The header ends with a line feed, just as data rows do.
        ''' </summary>
        Friend Shared Function getCsvHeaderRow(ByVal csvFileType As PurchaseOrderFileType, ByVal theSystemSettings As PocSystemSettings) As String
            Dim csvDetail As New StringBuilder("Order Number,Order Date")
            If csvFileType = PurchaseOrderFileType.mapDeliveryNotesList Then
                csvDetail.Append(",Due Date")
            End If
            csvDetail.Append(",Raised By,Approver/s,Status")

            If csvFileType = PurchaseOrderFileType.purchaseOrdersList Or csvFileType = PurchaseOrderFileType.mapPurchaseOrdersList Then
                csvDetail.Append(",Awaiting Approval In Group")
            End If
            csvDetail.Append(",Invoice Number,Supplier Account,Supplier Name")

            ' The prepayment column appears only when the setting is on. toCsv checks the same
            ' setting, so header and rows stay aligned.
            If theSystemSettings.showPrepayLineItemButton = True Then
                If csvFileType = PurchaseOrderFileType.purchaseOrdersList Or csvFileType = PurchaseOrderFileType.mapPurchaseOrdersList Then
                    csvDetail.Append(",Prepayment Order")
                End If
            End If

            If csvFileType = PurchaseOrderFileType.purchaseOrdersList Then
                csvDetail.Append(",Document Description")
            End If

            If csvFileType = PurchaseOrderFileType.purchaseOrdersList Or csvFileType = PurchaseOrderFileType.mapPurchaseOrdersList Then
                csvDetail.Append(",Net Total,Tax Total,Gross Total,In ERP")
            End If

            If csvFileType = PurchaseOrderFileType.mapPurchaseOrdersList Then
                csvDetail.Append(",Product Code,Description,Nominal Code,Department Code,Project,Net Amount,Tax Amount,Line Due Date")
            End If

            If csvFileType = PurchaseOrderFileType.mapDeliveryNotesList Then
                csvDetail.Append(",Product Code,Description,Qty Ordered,Qty Received")
            End If

            Return csvDetail.ToString & Chr(10)

        End Function

        ''' <summary>
        ''' purchaseOrdersList gives one row per order. Both map types give one row per line item,
        ''' repeating the order-level fields on each row. An order with no line items produces an
        ''' empty string for the map types.
        ''' </summary>
        Friend Function toCsv(ByVal groupList As List(Of PurchaseOrderAuthorisationGroup), ByVal csvFileType As PurchaseOrderFileType, theSystemSettings As PocSystemSettings) As String


            ' The Invoice Number column is filled from ORDER_NUMBER and left blank when that is
            ' zero.
            Dim invoiceNumber As String = String.Empty
            If Me.ORDER_NUMBER <> 0 Then
                invoiceNumber = Me.ORDER_NUMBER
            End If

            Dim prepayItemMessageTextForCsv As String = String.Empty
            If Me.hasPrepayItems() Then
                prepayItemMessageTextForCsv = CONSTANT_PREPAY_CHECKBOX_TEXT
            End If

            ' Runs once before the row loop, ahead of the totals columns that read BASE_TOT_NET,
            ' BASE_TOT_TAX and baseGrossTotal.
            Me.checkExchangeRateAndGrossTotal()

            'Lists
            Dim csvDetail As New StringBuilder()
            Dim loopTimes As Integer = 1
            If csvFileType = PurchaseOrderFileType.mapDeliveryNotesList Or csvFileType = PurchaseOrderFileType.mapPurchaseOrdersList Then
                loopTimes = Me.lineItems.Count
            End If

            For loopCounter As Integer = 0 To loopTimes - 1
                csvDetail.Append(Me.id)
                csvDetail.Append(","c)
                csvDetail.Append(Me.ORDER_DATE.ToString(defaultDateFormat))
                If csvFileType = PurchaseOrderFileType.mapDeliveryNotesList Then
                    Dim dateText As String = String.Empty
                    ' A DUE_DATE equal to Nothing, the default date, gives an empty column rather
                    ' than a default date string.
                    If Me.DUE_DATE <> Nothing Then
                        dateText = Me.DUE_DATE.ToString(defaultDateFormat)
                    End If
                    csvDetail.Append(","c)
                    csvDetail.Append(dateText)
                End If
                csvDetail.Append(","c)
                csvDetail.Append(Me.raisedByName)

                csvDetail.Append(","c)
                ' Wrapped in quote markers so that commas inside the approver list stay within one
                ' field.
                csvDetail.Append(quoteMarker & Me.getApproverList(PurchaseOrderAuthorisation.ApproverListScope.authorised, PurchaseOrderAuthorisation.ApproverListFormat.standard) & quoteMarker)

                csvDetail.Append(","c)
                csvDetail.Append(Me.poStatus)

                If csvFileType = PurchaseOrderFileType.purchaseOrdersList Or csvFileType = PurchaseOrderFileType.mapPurchaseOrdersList Then
                    csvDetail.Append(","c)

                    Dim groupName As String = String.Empty
                    ' The group is looked up only for awaiting-authorisation statuses. A failed
                    ' lookup writes "No Group Found" instead of stopping the export.
                    If AwaitingAuthorisationStatuses.ShortColumnNames.Contains(Me.poStatus) Then
                        Try
                            groupName = PurchaseOrderAuthorisationGroup.getGroupById(groupList, Me.awaitingAuthorisationInGroup).name
                        Catch
                            groupName = "No Group Found"
                        End Try

                    End If
                    csvDetail.Append(groupName)
                End If

                csvDetail.Append(","c)
                csvDetail.Append(invoiceNumber)

                csvDetail.Append(","c)
                csvDetail.Append(Me.ACCOUNT_REF)

                csvDetail.Append(","c)
                Dim supplierName As String = Nothing
                ' Any failure finding the supplier leaves supplierName as Nothing, so an empty
                ' field is appended and the columns stay aligned.
                Try
                    supplierName = SupplierCode.findByAccountRef(Me.ACCOUNT_REF).NAME
                Catch
                End Try

                csvDetail.Append(supplierName)

                If theSystemSettings.showPrepayLineItemButton = True Then
                    If csvFileType = PurchaseOrderFileType.purchaseOrdersList Then
                        csvDetail.Append(","c)
                        csvDetail.Append(prepayItemMessageTextForCsv)
                    End If

                    If csvFileType = PurchaseOrderFileType.mapPurchaseOrdersList Then
                        Dim prepayItemMessageTextForMapCsv As String = String.Empty
                        ' The map list flags each line's own prepay state, while the plain list
                        ' flags the whole order through hasPrepayItems.
                        If Me.lineItems(loopCounter).isPrepayItem Then
                            prepayItemMessageTextForMapCsv = CONSTANT_PREPAY_CHECKBOX_TEXT
                        End If
                        csvDetail.Append(","c)
                        csvDetail.Append(prepayItemMessageTextForMapCsv)
                    End If
                End If

                If csvFileType = PurchaseOrderFileType.purchaseOrdersList Then
                    Dim description As String = Nothing
                    Try
                        ' Embedded quote markers are escaped before the text is wrapped in quotes.
                        ' If building the description fails, an empty quoted field is written.
                        description = Me.getLedgerDocumentDescription(theSystemSettings.showDetailsInLists).Replace(quoteMarker, escapedQuoteMarker)
                    Catch
                    End Try
                    csvDetail.Append(","c)
                    csvDetail.Append(quoteMarker & description & quoteMarker)
                End If

                If csvFileType = PurchaseOrderFileType.purchaseOrdersList Or csvFileType = PurchaseOrderFileType.mapPurchaseOrdersList Then
                    csvDetail.Append(","c)
                    ' Order totals are rounded to 2 places. On map rows the same order totals are
                    ' repeated on every line's row.
                    csvDetail.Append(Math.Round(Me.BASE_TOT_NET, 2))
                    csvDetail.Append(","c)
                    csvDetail.Append(Math.Round(Me.BASE_TOT_TAX, 2))
                    csvDetail.Append(","c)
                    csvDetail.Append(Math.Round(Me.baseGrossTotal, 2))
                    csvDetail.Append(","c)
                    csvDetail.Append(Me.getPostedCodeInitial)
                End If

                If csvFileType = PurchaseOrderFileType.mapPurchaseOrdersList Then
                    csvDetail.Append(","c)
                    csvDetail.Append(Me.lineItems(loopCounter).STOCK_CODE)

                    Dim description As String = Nothing
                    Try
                        description = Me.lineItems(loopCounter).DESCRIPTION.Replace(quoteMarker, escapedQuoteMarker)
                    Catch
                    End Try
                    csvDetail.Append(","c)
                    csvDetail.Append(quoteMarker & description & quoteMarker)

                    csvDetail.Append(","c)
                    csvDetail.Append(Me.lineItems(loopCounter).NOMINAL_CODE)

                    csvDetail.Append(","c)
                    csvDetail.Append(Me.lineItems(loopCounter).DEPT_NUMBER)

                    Dim projectCodeText As String = String.Empty
                    Try
                        ' A project that cannot be resolved leaves the Project column empty rather
                        ' than failing the row.
                        projectCodeText = Project.getProjectFromList(Me.lineItems(loopCounter).PROJECT_ID, True).Reference
                    Catch

                    End Try

                    csvDetail.Append(","c)
                    csvDetail.Append(projectCodeText)

                    csvDetail.Append(","c)
                    ' Line net and tax amounts are written without rounding, unlike the order
                    ' totals above.
                    csvDetail.Append(Me.lineItems(loopCounter).NET_AMOUNT)

                    csvDetail.Append(","c)
                    csvDetail.Append(Me.lineItems(loopCounter).TAX_AMOUNT)

                    Dim dueDateText As String = String.Empty
                    If Me.lineItems(loopCounter).DUE_DATE <> Nothing Then
                        dueDateText = Me.lineItems(loopCounter).DUE_DATE.ToString(defaultDateFormat)
                    End If

                    csvDetail.Append(","c)
                    csvDetail.Append(dueDateText)
                End If

                If csvFileType = PurchaseOrderFileType.mapDeliveryNotesList Then
                    csvDetail.Append(","c)
                    csvDetail.Append(Me.lineItems(loopCounter).STOCK_CODE)
                    Dim description As String = Nothing
                    Try
                        description = Me.lineItems(loopCounter).DESCRIPTION.Replace(quoteMarker, escapedQuoteMarker)
                    Catch
                    End Try
                    csvDetail.Append(","c)
                    csvDetail.Append(quoteMarker & description & quoteMarker)

                    csvDetail.Append(","c)
                    csvDetail.Append(Me.lineItems(loopCounter).QTY_ORDER)

                    csvDetail.Append(","c)
                    csvDetail.Append(Me.lineItems(loopCounter).QTY_DELIVERED)
                End If

                ' Each row ends with a line feed, matching the header row's terminator.
                csvDetail.Append(Chr(10))
            Next

            Return csvDetail.ToString

        End Function

        ''' <summary>
        ''' Copies header fields one by one, but ORDER_DATE is set to Today. deliveries,
        ''' authorisations and orderComplete are not assigned here.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Dim clonedObject As New PurchaseOrder
            clonedObject.id = Me.id
            clonedObject.poStatus = Me.poStatus
            clonedObject.poVersion = Me.poVersion
            clonedObject.raisedByName = Me.raisedByName
            clonedObject.raisedByEmailAddress = Me.raisedByEmailAddress
            clonedObject.awaitingAuthorisationInGroup = Me.awaitingAuthorisationInGroup
            clonedObject.memorisedName = Me.memorisedName
            clonedObject.grossTotal = Me.grossTotal
            clonedObject.description = Me.description
            clonedObject.ACCOUNT_REF = Me.ACCOUNT_REF
            clonedObject.ADDRESS_1 = Me.ADDRESS_1
            clonedObject.ADDRESS_2 = Me.ADDRESS_2
            clonedObject.ADDRESS_3 = Me.ADDRESS_3
            clonedObject.ADDRESS_4 = Me.ADDRESS_4
            clonedObject.ADDRESS_5 = Me.ADDRESS_5
            clonedObject.AMOUNT_PREPAID = Me.AMOUNT_PREPAID
            clonedObject.ANALYSIS_1 = Me.ANALYSIS_1
            clonedObject.ANALYSIS_2 = Me.ANALYSIS_2
            clonedObject.ANALYSIS_3 = Me.ANALYSIS_3
            clonedObject.BASE_AMOUNT_PAID = Me.BASE_AMOUNT_PAID
            clonedObject.BASE_CARR_NET = Me.BASE_CARR_NET
            clonedObject.BASE_CARR_TAX = Me.BASE_CARR_TAX
            clonedObject.BASE_SETT_DISC_RATE = Me.BASE_SETT_DISC_RATE
            clonedObject.BASE_TOT_NET = Me.BASE_TOT_NET
            clonedObject.BASE_TOT_TAX = Me.BASE_TOT_TAX
            clonedObject.CARR_DEPT_NUMBER = Me.CARR_DEPT_NUMBER
            clonedObject.CARR_NET = Me.CARR_NET
            clonedObject.CARR_NOM_CODE = Me.CARR_NOM_CODE
            clonedObject.CARR_TAX = Me.CARR_TAX
            clonedObject.CARR_TAX_CODE = Me.CARR_TAX_CODE
            clonedObject.CONSIGNMENT_REF = Me.CONSIGNMENT_REF
            clonedObject.CONTACT_NAME = Me.CONTACT_NAME
            clonedObject.COST_CODE_ID = Me.COST_CODE_ID
            clonedObject.COURIER = Me.COURIER
            clonedObject.CURRENCYID = Me.CURRENCYID
            clonedObject.CURRENCY_USED = Me.CURRENCY_USED
            clonedObject.DEL_ADDRESS_1 = Me.DEL_ADDRESS_1
            clonedObject.DEL_ADDRESS_2 = Me.DEL_ADDRESS_2
            clonedObject.DEL_ADDRESS_3 = Me.DEL_ADDRESS_3
            clonedObject.DEL_ADDRESS_4 = Me.DEL_ADDRESS_4
            clonedObject.DEL_ADDRESS_5 = Me.DEL_ADDRESS_5
            clonedObject.DELETED_FLAG = Me.DELETED_FLAG
            clonedObject.DELIVERY_DATE = Me.DELIVERY_DATE
            clonedObject.DELIVERY_NAME = Me.DELIVERY_NAME
            clonedObject.DISCOUNT_TYPE = Me.DISCOUNT_TYPE
            ' If reading DUE_DATE throws, the clone gets Nothing instead and cloning continues.
            Try
                clonedObject.DUE_DATE = Me.DUE_DATE
            Catch
                clonedObject.DUE_DATE = Nothing
            End Try

            clonedObject.EMAILED = Me.EMAILED
            clonedObject.EURO_GROSS = Me.EURO_GROSS
            clonedObject.EURO_RATE = Me.EURO_RATE
            clonedObject.EXTERNAL_USAGE = Me.EXTERNAL_USAGE
            clonedObject.FIRST_ITEM = Me.FIRST_ITEM
            clonedObject.FOREIGN_GROSS = Me.FOREIGN_GROSS
            clonedObject.FOREIGN_RATE = Me.FOREIGN_RATE
            clonedObject.GLOBAL_DEPT_NUMBER = Me.GLOBAL_DEPT_NUMBER
            clonedObject.INTRASTAT_STATUS = Me.INTRASTAT_STATUS
            clonedObject.INVOICE_NUMBER = Me.INVOICE_NUMBER
            clonedObject.ITEMS_NET = Me.ITEMS_NET
            clonedObject.ITEMS_TAX = Me.ITEMS_TAX
            clonedObject.LAST_UPDATED = Me.LAST_UPDATED
            clonedObject.NAME = Me.NAME
            clonedObject.NOTES_1 = Me.NOTES_1
            clonedObject.NOTES_2 = Me.NOTES_2
            clonedObject.NOTES_3 = Me.NOTES_3
            clonedObject.ORDER_DATE = Today
            clonedObject.ORDER_NUMBER = Me.ORDER_NUMBER
            clonedObject.ORDER_NUMBER_AS_INTEGER = Me.ORDER_NUMBER_AS_INTEGER
            clonedObject.ORDER_TYPE = Me.ORDER_TYPE
            clonedObject.PAYMENT_REF = Me.PAYMENT_REF
            clonedObject.PAYMENT_TYPE = Me.PAYMENT_TYPE
            clonedObject.POSTED_CODE = Me.POSTED_CODE
            clonedObject.PRACTICE_SOLUTIONS_REFN = Me.PRACTICE_SOLUTIONS_REFN
            clonedObject.PRINTED_CODE = Me.PRINTED_CODE
            clonedObject.PROJECT_ID = Me.PROJECT_ID
            clonedObject.RECORD_CREATE_DATE = Me.RECORD_CREATE_DATE
            clonedObject.RECORD_DELETED = Me.RECORD_DELETED
            clonedObject.RECORD_MODIFY_DATE = Me.RECORD_MODIFY_DATE
            clonedObject.RECURRING_REFERENCE = Me.RECURRING_REFERENCE
            clonedObject.SETTLEMENT_DISC_RATE = Me.SETTLEMENT_DISC_RATE
            clonedObject.SETTLEMENT_DUE_DAYS = Me.SETTLEMENT_DUE_DAYS
            clonedObject.STATUS = Me.STATUS
            clonedObject.SUPP_DISC_RATE = Me.SUPP_DISC_RATE
            clonedObject.SUPP_ORDER_NUMBER = Me.SUPP_ORDER_NUMBER
            clonedObject.SUPP_TEL_NUMBER = Me.SUPP_TEL_NUMBER
            clonedObject.TAKEN_BY = Me.TAKEN_BY
            clonedObject.TOTAL_BYTES = Me.TOTAL_BYTES

            clonedObject.RecordNumber = Me.RecordNumber

            ' A fresh list with cloned items keeps the clone's lines apart from the source's. Each
            ' copied line is pointed back at the clone, so later recalculation updates the clone
            ' and not the original.
            clonedObject.lineItems = New List(Of LineItem)
            For Each item In Me.lineItems
                clonedObject.lineItems.Add(item.Clone)
                clonedObject.lineItems.Last.parentDocument = clonedObject
            Next

            Return clonedObject
        End Function

        ''' <summary>
        ''' Linear search that returns the first order with a matching id. It never returns Nothing:
        ''' a missing id raises PurchaseOrderException.
        ''' </summary>
        Friend Shared Function findPurchaseOrderByIdInList(ByVal poList As List(Of PurchaseOrder), ByVal poIdToFind As Integer) As PurchaseOrder
            For Each po In poList
                If po.id = poIdToFind Then
                    Return po
                End If
            Next

            Throw New PurchaseOrderException(Constants.purchaseOrderNotFoundPrefix & poIdToFind & Constants.notFoundSuffix)
        End Function

        ''' <summary>
        ''' Duplicates are detected by deliveryId only. A delivery with an empty id is never treated
        ''' as recorded, and a null deliveries list gives False.
        ''' </summary>
        Friend Function deliveryHasAlreadyBeenRecorded(ByVal theDelivery As PoDelivery) As Boolean
            Dim deliveryAlreadyRecorded As Boolean = False

            If Me.deliveries IsNot Nothing Then
                For Each delivery In Me.deliveries
                    If theDelivery.deliveryId <> String.Empty Then
                        If delivery.deliveryId = theDelivery.deliveryId Then
                            deliveryAlreadyRecorded = True
                            Exit For
                        End If
                    End If
                Next
            End If

            Return deliveryAlreadyRecorded
        End Function

        ''' <summary>
        ''' Each delivery line names a zero-based index into lineItems. The delivered quantity,
        ''' order quantity, allocation and price of that line are adjusted, and the delivery is
        ''' appended. For non-cancellations the order status is then derived.
        ''' </summary>
        Friend Sub recordDelivery(ByVal theDelivery As PoDelivery, isCancellation As Boolean, theSystemSettings As PocSystemSettings)

            ' Re-points every line at this order, so calculateInvoiceTotals and the per-line
            ' change methods below act on this instance.
            For Each lineItem In Me.lineItems
                lineItem.parentDocument = Me
            Next

            ' STATUS is converted to Boolean, so any nonzero value counts as stock on order.
            Dim currentOrderIsStockOnOrder As Boolean = Me.STATUS

            If Me.deliveries Is Nothing Then
                Me.deliveries = New List(Of PoDelivery)
                'Sets the quantities correctly for Sage orders
                If isCancellation = False AndAlso currentOrderIsStockOnOrder = False Then
                    For Each lineItem In Me.lineItems
                        lineItem.QTY_ALLOCATED = lineItem.QTY_ORDER
                        lineItem.QTY_DESPATCH = lineItem.QTY_ORDER
                    Next
                End If
            End If
            Dim deliveryLineStartIndex As Integer = theDelivery.lines.Count - 1
            For loopCounter As Integer = 0 To deliveryLineStartIndex
                Dim lineNumberToCheck As Integer = theDelivery.lines(loopCounter).line
                Dim item As LineItem = Me.lineItems(lineNumberToCheck)
                Dim qtyDeliveredNumber As Decimal = theDelivery.lines(loopCounter).qty
                ' Both quantities are rounded to the configured decimal places before any
                ' arithmetic, so the later comparisons work at the same precision.
                item.QTY_ORDER = Math.Round(item.QTY_ORDER, SetupData.getQuantityDecimalPlaces())
                item.QTY_DELIVERED = Math.Round(item.QTY_DELIVERED, SetupData.getQuantityDecimalPlaces())
                ' The running total is taken before QTY_DELIVERED is incremented further down.
                Dim newQtyDelivered As Decimal = item.QTY_DELIVERED + qtyDeliveredNumber
                Dim qtyAllocated As Decimal = item.QTY_ALLOCATED
                Dim resetTotals As Boolean = False
                If lineNumberToCheck > Me.lineItems.Count - 1 Then
                    Throw New FatalException("Line Number to check is greater than the line items of po: " & lineNumberToCheck & " PO id: " & Me.id & ".")
                End If
                ' On a line's first delivery the original quantity and price are recorded, before
                ' any change below can overwrite them.
                If item.QTY_DELIVERED = 0 Then
                    item.originalOrderQuantity = item.QTY_ORDER
                    item.originalUnitPrice = item.UNIT_PRICE
                End If

                ' A final delivery closes the line at what has actually arrived. With 10 ordered,
                ' 4 already delivered and 3 now, QTY_ORDER becomes 7. That 7 is taken off order
                ' unless the order is stock on order, in which case the current allocation is
                ' used.
                If theDelivery.lines(loopCounter).isFinal Then
                    item.QTY_ORDER = newQtyDelivered
                    If currentOrderIsStockOnOrder = False Then
                        theDelivery.lines(loopCounter).qtyToTakeOffOrder = item.QTY_ORDER
                    Else
                        theDelivery.lines(loopCounter).qtyToTakeOffOrder = item.QTY_ALLOCATED
                    End If

                    item.QTY_ALLOCATED = 0
                    item.QTY_DESPATCH = 0
                    Me.calculateInvoiceTotals()
                Else
                    ' A normal delivery takes its own quantity off order. A cancellation without
                    ' automatic reordering also adds the whole order quantity: 2 delivered against
                    ' 10 ordered gives 12.
                    theDelivery.lines(loopCounter).qtyToTakeOffOrder = theDelivery.lines(loopCounter).qty
                    If isCancellation AndAlso theSystemSettings.automaticallyOrderNewPOs = False Then
                        theDelivery.lines(loopCounter).qtyToTakeOffOrder += item.QTY_ORDER
                    End If
                End If

                ' And binds tighter than Or, so the test reads: over-delivery, or under-delivery
                ' on a final line. A final line's QTY_ORDER was just set to newQtyDelivered, so
                ' the test fires when a non-final line's running total exceeds the order.
                If newQtyDelivered > item.QTY_ORDER Or newQtyDelivered < item.QTY_ORDER And theDelivery.lines(loopCounter).isFinal Then
                    item.changeInQuantity(newQtyDelivered)
                    theDelivery.lines(loopCounter).orderQuantityChanged = True
                    resetTotals = True
                End If

                ' A newUnitPrice of zero means no price was supplied, so only a nonzero, different
                ' price is applied.
                If theDelivery.lines(loopCounter).newUnitPrice <> 0 And theDelivery.lines(loopCounter).newUnitPrice <> item.UNIT_PRICE Then
                    item.changeInUnitPrice(theDelivery.lines(loopCounter).newUnitPrice)
                    theDelivery.lines(loopCounter).unitPriceChanged = True
                    resetTotals = True
                End If

                item.DELIVERY_DATE = Today
                item.QTY_DELIVERED += qtyDeliveredNumber

                ' Allows over-delivery of up to 0.01. With 5 ordered, 5.005 delivered passes and
                ' 5.02 throws. Lines earlier in this delivery have already been updated by then,
                ' and the delivery is not appended.
                If item.QTY_ORDER - item.QTY_DELIVERED < -0.01 Then
                    Throw New RecoverableException("The Quantity Delivered has been entered greater than the Quantity Ordered on line: " & (lineNumberToCheck + 1) & " with Stock Code: " & item.STOCK_CODE & ". The Quantity Ordered is: " & item.QTY_ORDER & " and the Quantity Delivered is: " & item.QTY_DELIVERED & ".")
                Else
                    ' The remaining quantity becomes both allocation and despatch. Within the
                    ' tolerance it can be slightly negative, for example -0.005.
                    Dim quantityRemaining As Decimal = item.QTY_ORDER - item.QTY_DELIVERED
                    item.QTY_ALLOCATED = quantityRemaining
                    item.QTY_DESPATCH = quantityRemaining
                    If resetTotals Then
                        Me.calculateInvoiceTotals()
                    End If
                End If
            Next

            ' The delivery is stored even for cancellations, so getPoStatePriorToCancellation and
            ' deliveryHasAlreadyBeenRecorded can see it.
            Me.deliveries.Add(theDelivery)

            If isCancellation = False Then
                If currentOrderIsStockOnOrder = False Then
                    Me.stockOnOrderUpdateRequired = True
                End If

                ' Completion is judged over all lines, not only those in this delivery. A delivery
                ' already flagged complete by the caller stays complete.
                If Me.hasOutstandingItems = False Then
                    theDelivery.orderComplete = True
                End If

                ' Its result picks the branch below: a correct posted code leads to a payment
                ' status, otherwise the order becomes fully received with STATUS 8.
                Dim postedCodeWasCorrect As Boolean = Me.ensurePostedCodeIsCorrect

                Me.orderComplete = theDelivery.orderComplete
                If Me.orderComplete Then
                    If postedCodeWasCorrect Then
                        ' POSTED_CODE 1 gives payment in progress; any other value gives payment
                        ' complete.
                        If Me.POSTED_CODE = 1 Then
                            Me.poStatus = CONSTANT_PO_STATUS_PAYMENT_IN_PROGRESS
                        Else
                            Me.poStatus = CONSTANT_PO_STATUS_PAYMENT_COMPLETE
                        End If
                    Else
                        Me.poStatus = CONSTANT_PO_STATUS_FULLY_RECEIVED
                        Me.STATUS = 8
                    End If
                Else
                    ' An incomplete order becomes partially received with STATUS 6, which the
                    ' Boolean conversion above then treats as stock on order.
                    Me.poStatus = CONSTANT_PO_STATUS_PARTIALLY_RECEIVED
                    Me.STATUS = 6
                End If
            End If
        End Sub


        ''' <summary>
        ''' Custom line items are skipped, and the first line with more ordered than delivered ends
        ''' the search. An order with no lines has nothing outstanding.
        ''' </summary>
        Friend Function hasOutstandingItems() As Boolean
            Dim outstandingItemsFound As Boolean = False

            For Each item In Me.lineItems
                If item.STOCK_CODE <> Constants.customLineItemStockCode Then
                    If item.QTY_ORDER > item.QTY_DELIVERED Then
                        outstandingItemsFound = True
                        Exit For
                    End If
                End If
            Next

            Return outstandingItemsFound
        End Function

        ''' <summary>
        ''' Filters on ORDER_NUMBER, not id, and keeps only values strictly greater than the limit.
        ''' So the default of 0 drops orders whose number is 0 or less.
        ''' </summary>
        Friend Shared Function loadPurchaseOrders(Optional ByVal ignoreUpToPurchaseOrderId As Integer = 0) As List(Of PurchaseOrder)
            Dim poList As List(Of PurchaseOrder) = getPurchaseOrders(Constants.ConnectionMode.BASIC, False, Constants.LoadingMode.Standard)

            Dim filteredPoList As New List(Of PurchaseOrder)
            For Each po In poList
                If po.ORDER_NUMBER > ignoreUpToPurchaseOrderId Then
                    filteredPoList.Add(po)
                End If
            Next

            Return filteredPoList
        End Function


        Friend Function insertOrUpdatePoAndEmailSupplier() As Boolean
            ' The save result is passed into the email call and replaced by its return value, so
            ' the email step runs whatever the save returned.
            Dim returnValue As Boolean = Me.insertOrUpdatePo

            returnValue = PurchaseOrderProcessing.EmailPurchaseOrder(Me, PurchaseOrderDocumentType.NEW_PO, returnValue, sessionId)

            Return returnValue
        End Function


        ''' <summary>
        ''' The attachment choice is read from system settings on each call. Nothing is passed, as a
        ''' String, for the third argument.
        ''' </summary>
        Friend Overloads Function emailSupplier(ByVal poDocType As PurchaseOrderDocumentType) As Boolean
            Dim attachDocuments As Boolean = PurchaseOrderProcessing.GetSystemSettings().attachDocumentsToEmailsSentToSupplier
            Return PurchaseOrderProcessing.SendPurchaseOrderEmail(Me, poDocType, CStr(Nothing), attachDocuments, sessionId)
        End Function


    End Class

End Module
