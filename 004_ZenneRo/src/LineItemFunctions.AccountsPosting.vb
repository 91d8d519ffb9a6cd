' Keeps the line items loaded for invoices, sales orders and purchase orders in separate per-type
' lists, lookups and locks. It also picks the data file, file type and record factory for each
' document type so batches can be read from the accounts data files. A purchase order line can be
' turned into a one-split purchase invoice transaction whose date and references are chosen by the
' system settings. Edited values are written back through a late-bound COM item, whose objects are
' released once the write finishes. Additional discounts can be recalculated from product pricing
' unless the line's discount is overridden.
Partial Module LineItemFunctions

    Partial Public Class LineItem
        Inherits SageDataObject

        'Types

        'Static Members

        Friend Shared Sub setLineItems(ByVal documentType As SageDocumentType, ByVal newLineItems As List(Of LineItem))
            ' A null list is ignored, so the existing cache and its loaded flag stay as they are;
            ' a document type other than the three handled also changes nothing.
            If newLineItems Is Nothing Then
                Exit Sub
            End If
            Select Case documentType
                Case SageDocumentType.INVOICE
                    ' Each document type has its own lock, so replacing one cache does not block
                    ' readers of the others. The list, lookup and loaded flag are swapped together
                    ' inside the lock.
                    SyncLock invoiceLineItemLock
                        resetList(SageDocumentType.INVOICE)
                        invoiceLineItems = newLineItems
                        ' The lookup is keyed by record number, and ToDictionary throws on a
                        ' duplicate key. If that happens, the new list is already assigned but the
                        ' lookup is not rebuilt and the loaded flag is not set.
                        invoiceLineItemLookup = invoiceLineItems.ToDictionary(Function(c) CInt(c.RecordNumber))
                        invoiceLineItemsLoaded = True
                    End SyncLock
                Case SageDocumentType.SALES_ORDER
                    SyncLock salesOrderLineItemLock
                        resetList(SageDocumentType.SALES_ORDER)
                        salesOrderLineItems = newLineItems
                        salesOrderLineItemLookup = salesOrderLineItems.ToDictionary(Function(c) CInt(c.RecordNumber))
                        salesOrderLineItemsLoaded = True
                    End SyncLock
                Case SageDocumentType.PURCHASE_ORDER
                    SyncLock purchaseOrderLineItemLock
                        resetList(SageDocumentType.PURCHASE_ORDER)
                        purchaseOrderLineItems = newLineItems
                        purchaseOrderLineItemLookup = purchaseOrderLineItems.ToDictionary(Function(c) CInt(c.RecordNumber))
                        purchaseOrderLineItemsLoaded = True
                    End SyncLock
            End Select
        End Sub

        ''' <summary>
        ''' Uses the product's own purchase nominal code when it is set, and otherwise falls back to
        ''' the stock purchase nominal from the setup data.
        ''' </summary>
        Friend Sub setNominalToDefaultPurchaseNominalForProduct()
            Dim product As ProductCode = Nothing
            product = ProductCode.getProductInfoFromList(Me.STOCK_CODE)
            If product.PURCHASE_NOMINAL_CODE <> String.Empty Then
                NOMINAL_CODE = product.PURCHASE_NOMINAL_CODE
            Else
                Dim setup As SetupData = SetupData.getSetupData(Constants.ConnectionMode.STKP, False)
                NOMINAL_CODE = setup.STOCK_PURCHASE_NOMINAL
            End If
        End Sub

        ''' <summary>
        ''' Builds a header with exactly one split that covers only the quantity delivered but not
        ''' yet invoiced on this line. Date, reference and extra reference each come from a separate
        ''' setting.
        ''' </summary>
        Friend Function toPurchaseInvoiceTransaction(ByVal theSystemSettings As PurchaseOrderFunctions.PocSystemSettings) As HeaderData
            Dim newTrans As New HeaderData
            With newTrans
                .splits = New List(Of SplitData)
                .splits.Add(New SplitData)

                ' CDate(Nothing) is Date.MinValue, which marks "no date chosen yet".
                Dim transactionDate As Date = CDate(Nothing)
                Select Case theSystemSettings.piInvoiceDateSetFrom
                    Case PurchaseOrderFunctions.PocSystemSettingsPiDateOption.TODAY
                        transactionDate = Date.Today
                    Case PurchaseOrderFunctions.PocSystemSettingsPiDateOption.ORDER_DATE
                        transactionDate = parentDocument.ORDER_DATE
                    Case PurchaseOrderFunctions.PocSystemSettingsPiDateOption.DELIVERY_DATE
                        Dim delivery As PurchaseOrderFunctions.PoDelivery = PurchaseOrderFunctions.PoDelivery.getMostRecentDeliveryInvolvingLineItem(Me)
                        If delivery IsNot Nothing Then
                            transactionDate = delivery.deliveryDate
                        End If
                End Select

                ' Falls back to today when no date was found, for example under the delivery-date
                ' option when the line has no delivery, or when the order date is unset.
                If transactionDate <= CDate(Nothing) Then
                    transactionDate = Date.Today
                End If

                ' Stays Nothing if the setting matches none of the cases below.
                Dim transactionRef As String = Nothing
                Select Case theSystemSettings.piRefSetFrom
                    Case PurchaseOrderFunctions.PocSystemSettingsRefOption.ORDER_NUMBER
                        transactionRef = parentDocument.ORDER_NUMBER
                    Case PurchaseOrderFunctions.PocSystemSettingsRefOption.ORDER_REFERENCE
                        transactionRef = parentDocument.INVOICE_NUMBER
                    ' An empty supplier GRN is treated like a missing delivery and falls back to
                    ' the document's INVOICE_NUMBER.
                    Case PurchaseOrderFunctions.PocSystemSettingsRefOption.SUPPLIER_GRN_OR_INVOICE_NUMBER
                        Dim delivery As PurchaseOrderFunctions.PoDelivery = PurchaseOrderFunctions.PoDelivery.getMostRecentDeliveryInvolvingLineItem(Me)
                        If delivery IsNot Nothing AndAlso delivery.supplierGrn <> String.Empty Then
                            transactionRef = delivery.supplierGrn
                        Else
                            transactionRef = parentDocument.INVOICE_NUMBER
                        End If
                    Case PurchaseOrderFunctions.PocSystemSettingsRefOption.SUPPLIER_ORDER_NUMBER
                        transactionRef = parentDocument.SUPP_ORDER_NUMBER
                End Select

                Dim transactionExRef As String = Nothing
                Select Case theSystemSettings.piExRefSetFrom
                    Case PurchaseOrderFunctions.PocSystemSettingsExRefOption.ORDER_NUMBER
                        transactionExRef = parentDocument.ORDER_NUMBER
                    Case PurchaseOrderFunctions.PocSystemSettingsExRefOption.ORDER_REFERENCE
                        transactionExRef = parentDocument.INVOICE_NUMBER
                    ' Unlike the reference above, only a missing delivery falls back to
                    ' INVOICE_NUMBER. A delivery with an empty GRN gives an empty extra reference.
                    Case PurchaseOrderFunctions.PocSystemSettingsExRefOption.SUPPLIER_GRN_OR_INVOICE_NUMBER
                        Dim delivery As PurchaseOrderFunctions.PoDelivery = PurchaseOrderFunctions.PoDelivery.getMostRecentDeliveryInvolvingLineItem(Me)
                        If delivery IsNot Nothing Then
                            transactionExRef = delivery.supplierGrn
                        Else
                            transactionExRef = parentDocument.INVOICE_NUMBER
                        End If
                    Case PurchaseOrderFunctions.PocSystemSettingsExRefOption.SUPPLIER_ORDER_NUMBER
                        transactionExRef = parentDocument.SUPP_ORDER_NUMBER
                    ' BLANK leaves the extra reference as Nothing.
                    Case PurchaseOrderFunctions.PocSystemSettingsExRefOption.BLANK
                        'Do nothing.
                End Select

                .ACCOUNT_REF = parentDocument.ACCOUNT_REF
                .DATE = transactionDate
                .DATE_DUE = Me.DUE_DATE
                .ref = transactionRef
                .splits(0).extraRef = transactionExRef
                .splits(0).nominalCode = Me.NOMINAL_CODE
                .splits(0).departmentCode = Me.DEPT_NUMBER
                .splits(0).fundNumber = Me.FUND_NUMBER
                .splits(0).projectId = Me.PROJECT_ID
                .splits(0).costCodeId = Me.COST_CODE_ID
                .splits(0).details = Me.DESCRIPTION
                ' Prorates the line net by the uninvoiced delivered quantity, so QTY_ORDER must be
                ' non-zero. Example: NET_AMOUNT 100, QTY_ORDER 4, QTY_DELIVERED 3 and QTY_INVOICED
                ' 1 give (100 / 4) * 2 = 50.
                .splits(0).netAmount = (Me.NET_AMOUNT / Me.QTY_ORDER) * (Me.QTY_DELIVERED - Me.QTY_INVOICED)
                .splits(0).taxCode = Me.TAX_CODE
                ' Tax uses the same proration as the net: TAX_AMOUNT 20 with the figures above
                ' gives 10.
                .splits(0).taxAmount = (Me.TAX_AMOUNT / Me.QTY_ORDER) * (Me.QTY_DELIVERED - Me.QTY_INVOICED)
            End With

            Return newTrans
        End Function

        ''' <summary>
        ''' The record number becomes the code through VB's implicit conversion to String.
        ''' </summary>
        Public Overrides Function toCode() As String
            Return RecordNumber
        End Function

        ''' <summary>
        ''' All document types share one index file; only the data file, its type and the record
        ''' factory change with the document type. The three Nothing arguments are passed unchanged
        ''' to LoadBatch.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(ByVal nextRecordNumberToLoad As Integer, ByVal documentType As SageDocumentType) As SageDataBatch
            Return LoadBatch(nextRecordNumberToLoad,
                             INDEX_FILE_NAME,
                             INDEX_FILE_TYPE,
                             getDataFileNameForAddressType(documentType),
                             getDataFileTypeForAddressType(documentType),
                             Nothing,
                             Nothing,
                             Nothing,
                             getDelegateForAddressType(documentType))
        End Function

        ''' <summary>
        ''' Returns Nothing for any document type other than the three handled.
        ''' </summary>
        Friend Shared Function getDataFileNameForAddressType(ByVal documentType As SageDocumentType) As String
            Select Case documentType
                Case SageDocumentType.INVOICE : Return DATA_FILE_NAME_INVOICE
                Case SageDocumentType.SALES_ORDER : Return DATA_FILE_NAME_SALES_ORDER
                Case SageDocumentType.PURCHASE_ORDER : Return DATA_FILE_NAME_PURCHASE_ORDER
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' The Nothing in Case Else converts to 0, because the function returns an Integer.
        ''' </summary>
        Friend Shared Function getDataFileTypeForAddressType(ByVal documentType As SageDocumentType) As Integer
            Select Case documentType
                Case SageDocumentType.INVOICE : Return DATA_FILE_TYPE_INVOICE
                Case SageDocumentType.SALES_ORDER : Return DATA_FILE_TYPE_SALES_ORDER
                Case SageDocumentType.PURCHASE_ORDER : Return DATA_FILE_TYPE_PURCHASE_ORDER
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Chooses the factory that builds a line item from a data record of the given document
        ''' type; an unknown type gives Nothing.
        ''' </summary>
        Friend Shared Function getDelegateForAddressType(ByVal documentType As SageDocumentType) As ObjectFactory
            Select Case documentType
                Case SageDocumentType.INVOICE : Return AddressOf getLineItemObjectFromDtaRecordInvoice
                Case SageDocumentType.SALES_ORDER : Return AddressOf getLineItemObjectFromDtaRecordSalesOrder
                Case SageDocumentType.PURCHASE_ORDER : Return AddressOf getLineItemObjectFromDtaRecordPurchaseOrder
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' sopPost has no declared type, so it and the objects taken from it are late-bound. Only
        ''' the item and its Fields collection obtained here are released; sopPost stays with the
        ''' caller.
        ''' </summary>
        Friend Sub update(ByRef sopPost)
            Dim popSopItem = sopPost.SopItem
            Dim popInvSopItemFields = popSopItem.Fields

            Try
                updateFieldValues(popInvSopItemFields)

                ' Set only after every field write succeeds. If a write throws, the flag stays
                ' unchanged and the Finally block still releases the COM objects.
                Me.existsInAccounts = True
            Finally
                ' Released in the reverse order they were obtained, fields collection first and
                ' then the item.
                SystemHelpers.ReleaseComObject(popInvSopItemFields)
                SystemHelpers.ReleaseComObject(popSopItem)
            End Try
        End Sub

        ''' <summary>
        ''' categoryQuantityExcludingThisLine lets the price calculation count the other lines of
        ''' the same category without counting this line twice.
        ''' </summary>
        Friend Sub updateAdditionalDiscounts(ByVal accountType As Constants.AccountType, ByVal accountRef As String, ByVal categoryQuantityExcludingThisLine As Decimal)
            ' A manually overridden discount is kept, so no repricing happens.
            If discountIsOverridden Then
                Exit Sub
            End If
            Dim theItem As ProductCode = ProductCode.getProductInfoFromList(Me.STOCK_CODE)
            Dim theReq As PriceFunctions.PriceCalculation = _
                New PriceFunctions.PriceCalculation(accountType, theItem, accountRef, Me.QTY_ORDER, Me.UNIT_PRICE, _
                                       Nothing, Nothing, categoryQuantityExcludingThisLine)
            ' The net amount is recomputed after the price information is updated, so the net is
            ' worked out from the new pricing.
            Me.updatePriceInformation(theReq)
            updateNetAmount()
        End Sub

        ''' <summary>
        ''' Copies each property into the COM field of the same name; only the fields listed here
        ''' are written.
        ''' </summary>
        Private Sub updateFieldValues(ByRef popInvSopItemFields As Object)
            popInvSopItemFields.Item(LineItemFieldNames.COMMENT_1).Value = COMMENT_1
            popInvSopItemFields.Item(LineItemFieldNames.COMMENT_2).Value = COMMENT_2
            popInvSopItemFields.Item(LineItemFieldNames.BASE_FULL_NET).Value = BASE_FULL_NET
            popInvSopItemFields.Item(LineItemFieldNames.BASE_NET).Value = BASE_NET
            popInvSopItemFields.Item(LineItemFieldNames.BASE_TAX).Value = BASE_TAX
            popInvSopItemFields.Item(LineItemFieldNames.DELIVERY_DATE).Value = DELIVERY_DATE
            popInvSopItemFields.Item(LineItemFieldNames.DEPT_NUMBER).Value = DEPT_NUMBER
            popInvSopItemFields.Item(LineItemFieldNames.DESCRIPTION).Value = DESCRIPTION
            popInvSopItemFields.Item(LineItemFieldNames.FULL_NET_AMOUNT).Value = FULL_NET_AMOUNT
            popInvSopItemFields.Item(LineItemFieldNames.ITEM_NUMBER).Value = ITEM_NUMBER
            popInvSopItemFields.Item(LineItemFieldNames.JOB_REFERENCE).Value = JOB_REFERENCE
            popInvSopItemFields.Item(LineItemFieldNames.NET_AMOUNT).Value = NET_AMOUNT
            popInvSopItemFields.Item(LineItemFieldNames.NOMINAL_CODE).Value = NOMINAL_CODE
            popInvSopItemFields.Item(LineItemFieldNames.QTY_ALLOCATED).Value = QTY_ALLOCATED
            popInvSopItemFields.Item(LineItemFieldNames.QTY_DELIVERED).Value = QTY_DELIVERED
            popInvSopItemFields.Item(LineItemFieldNames.QTY_DESPATCH).Value = QTY_DESPATCH
            popInvSopItemFields.Item(LineItemFieldNames.QTY_INTRASTAT_CONFIRMED).Value = QTY_INTRASTAT_CONFIRMED
            ' QTY_INVOICED is written only for purchase orders and is left as it was for other
            ' document types.
            If documentType = SageDocumentType.PURCHASE_ORDER Then
                popInvSopItemFields.Item(LineItemFieldNames.QTY_INVOICED).Value = QTY_INVOICED
            End If
            popInvSopItemFields.Item(LineItemFieldNames.QTY_ORDER).Value = QTY_ORDER
            popInvSopItemFields.Item(LineItemFieldNames.SERVICE_FLAG).Value = SERVICE_FLAG
            popInvSopItemFields.Item(LineItemFieldNames.STOCK_CODE).Value = STOCK_CODE
            popInvSopItemFields.Item(LineItemFieldNames.TAX_AMOUNT).Value = TAX_AMOUNT
            popInvSopItemFields.Item(LineItemFieldNames.TAX_CODE).Value = TAX_CODE
            popInvSopItemFields.Item(LineItemFieldNames.TAX_RATE).Value = TAX_RATE
            popInvSopItemFields.Item(LineItemFieldNames.UNIT_OF_SALE).Value = UNIT_OF_SALE
            popInvSopItemFields.Item(LineItemFieldNames.UNIT_PRICE).Value = UNIT_PRICE
        End Sub


    End Class


End Module
