' Defines the line item of a ledger document: properties that mirror database columns, plus values
' derived for discounts, currency rounding and special stock codes. Many derived members read the
' owning parentDocument, and documentType takes the parent's type until the line has its own.
' JOB_REFERENCE holds both a number and an optional trailing marker string, which setFlag,
' getFlagValueFromJobReference, getNumberCurrentlyExpanded and setNumberCurrentlyExpanded write
' and read. The shared getLineItems returns a cached list for each document type, calling
' loadLineItems first when that type is not loaded yet or a reload is forced.
Partial Module LineItemFunctions

#Region "Classes"
    Partial Public Class LineItem
        Inherits SageDataObject

#Region "Properties"
#Region "Public Fields (Direct database access)"
        Public Property FULL_NET_AMOUNT As Decimal
        Public Property FUND_NUMBER as Integer
        Public Property INVOICE_NUMBER As Integer
        Public Property ITEM_NUMBER As Short
        Public Property ITEMID as Integer
        Public Property IS_NEGATIVE_LINE as UInt16
        Public Property JOB_REFERENCE As String

        ''' <summary>
        ''' Reads lazily. While the line's own type is None, the getter copies the parent's type and
        ''' caches it. After that, a change to the parent's type is not seen here unless the setter
        ''' is called again.
        ''' </summary>
        Public Property documentType As LedgerDocumentFunctions.SageDocumentType
            Get
                If _documentType = LedgerDocumentFunctions.SageDocumentType.None AndAlso parentDocument IsNot Nothing Then
                    _documentType = parentDocument.documentType
                End If
                Return _documentType
            End Get
            Set(Value As LedgerDocumentFunctions.SageDocumentType)
                _documentType = Value
            End Set
        End Property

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
        ''' <summary>
        ''' The setter clears the cached product so that setLineProductIfNecessary looks up the new
        ''' code. This includes the copy made in Clone.
        ''' </summary>
        Public Property STOCK_CODE As String
            Get
                Return _stockCode
            End Get
            Set(Value As String)
                _stockCode = Value
                _lineProduct = Nothing
            End Set
        End Property

        Public Property TAX_AMOUNT As Decimal
        Public Property TAX_CODE As Short
        Public Property TAX_FLAG As Byte
        Public Property TAX_RATE As Decimal
        Public Property TEXT As String
        Public Property UNIT_OF_SALE As String
        Public Property UNIT_PRICE As Decimal
#End Region

#Region "Public Fields (Required external access)"
        Property originalOrderQuantity As Decimal
        Property originalUnitPrice As Decimal
        Public Property RecordNumber As UInt32
        Public Property serviceItemText As String
#End Region

#Region "Friend Fields"
        Friend Property grossAmount As Decimal
        Friend Property supplierAccountRef As String
        Friend Property selected As Boolean
        Friend Property priceInFinalCurrency As Boolean
        Friend Property lineHasRoundingError As Boolean
        Friend Property existsInAccounts As Boolean
        Friend Property previousLineItem As LineItem
#End Region

#Region "Discounts and Overrides"
        Public Property originalOrder As Integer
        Public Property finalDeliveryReason As Integer
        Friend Property customerDiscount As Decimal
        Friend Property productDiscount As Decimal
        Friend Property categoryDiscount As Decimal
        Friend Property overrideDiscount As Decimal
        Public Property departmentCodeIsOverridden As Boolean
        Public Property discountIsOverridden As Boolean
        Public Property nominalCodeIsOverridden As Boolean
        Public Property taxAmountIsOverridden As Boolean
        Public Property taxCodeIsOverridden As Boolean
        Public Property unitPriceIsOverridden As Boolean
        Public Property descriptionIsOverridden As Boolean
        Public Property unitOfSaleOverridden As Boolean
        Public Property isPrepayItem As Boolean
        Friend Property isFlagged As Boolean
        Friend Property additionalInformation As String
#End Region

#Region "Private Fields"
#End Region

#Region "Shared Fields"
#End Region

#Region "Derived Properties"
        ''' <summary>
        ''' Uses the parent's documentType, not the line's cached one. It is False when there is no
        ''' parent, and True for SALES_ORDER or for the enum value 0.
        ''' </summary>
        Friend ReadOnly Property isSalesLedgerDocument As Boolean
            Get
                Dim result As Boolean
                If parentDocument IsNot Nothing Then
                    If parentDocument.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER OrElse parentDocument.documentType = 0 Then
                        result = True
                    End If
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Looks up the product once per stock code. A null or empty STOCK_CODE leaves _lineProduct
        ''' as Nothing.
        ''' </summary>
        Private Sub setLineProductIfNecessary()
            If _lineProduct Is Nothing AndAlso Not String.IsNullOrEmpty(STOCK_CODE) Then
                _lineProduct = ProductFunctions.ProductCode.getProductInfoFromList(STOCK_CODE)
            End If
        End Sub

        ''' <summary>
        ''' And binds tighter than OrElse, so this reads as (purchase order And code is not the
        ''' first string) OrElse code equals the second string. parentDocument must be set, since it
        ''' is read even when the OrElse side would be true.
        ''' </summary>
        Friend ReadOnly Property projectIsPossible As Boolean
            Get
                Return parentDocument.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER And STOCK_CODE <> StringTable.GetString(-54300198) OrElse STOCK_CODE = StringTable.GetString(-54337892)
            End Get
        End Property

        ''' <summary>
        ''' Plain sum of the four percentage parts. Nothing here keeps it equal to DISCOUNT_AMOUNT
        ''' or to totalDiscountAmount.
        ''' </summary>
        Friend ReadOnly Property totalDiscountRate As Decimal
            Get
                Return customerDiscount + productDiscount + categoryDiscount + overrideDiscount
            End Get
        End Property

        Public Property totalDiscountAmount As Decimal

        ''' <summary>
        ''' Gives the part of DISCOUNT_AMOUNT not covered by the customer, product and category
        ''' parts. For example, 15 - 5 - 5 - 2 = 3.
        ''' </summary>
        Private ReadOnly Property derivedOverrideDiscount As Decimal
            Get
                Return DISCOUNT_AMOUNT - customerDiscount - productDiscount - categoryDiscount
            End Get
        End Property

        ''' <summary>
        ''' Like derivedOverrideDiscount but keeps the category part inside the result. For example,
        ''' 15 - 5 - 5 = 5.
        ''' </summary>
        Private ReadOnly Property derivedSageAdditionalDiscount As Decimal
            Get
                Return DISCOUNT_AMOUNT - customerDiscount - productDiscount
            End Get
        End Property

        ''' <summary>
        ''' Treats DISCOUNT_AMOUNT as a percentage of the whole line. For example, quantity 4 at
        ''' 2.50 with a discount of 10 gives 10 * 0.9 = 9.
        ''' </summary>
        Friend ReadOnly Property discountedTotalPrice As Decimal
            Get
                Return totalOrderPrice * (1D - DISCOUNT_AMOUNT / 100D)
            End Get
        End Property

        ''' <summary>
        ''' Same percentage applied to one unit. For example, 2.50 * (100 - 10) / 100 = 2.25.
        ''' </summary>
        Friend ReadOnly Property discountedUnitPrice As Decimal
            Get
                Return UNIT_PRICE * (100D - DISCOUNT_AMOUNT) / 100D
            End Get
        End Property

        ''' <summary>
        ''' Treats an unset (zero) FOREIGN_RATE as 1 so the division in hasRoundingError never
        ''' divides by zero.
        ''' </summary>
        Private ReadOnly Property foreignRateToUse As Decimal
            Get
                Dim rate As Decimal = FOREIGN_RATE
                If rate = 0D Then
                    rate = 1D
                End If
                Return rate
            End Get
        End Property

        ''' <summary>
        ''' Converts the foreign net amount to base currency by dividing by the rate, rounding to 4
        ''' and then to 2 places, and compares it with BASE_FULL_NET. For example, 100 / 1.2 gives
        ''' 83.3333 and then 83.33; a stored base of 83.34 sets the result.
        ''' </summary>
        Friend ReadOnly Property hasRoundingError As Boolean
            Get
                Dim result As Boolean = False
                If Math.Round(Convert.ToDouble(Math.Round(FULL_NET_AMOUNT / foreignRateToUse, 4, MidpointRounding.AwayFromZero)), 2, MidpointRounding.AwayFromZero) <> Convert.ToDouble(BASE_FULL_NET) Then
                    result = True
                End If
                ' At a rate of one, any difference between the foreign and base net amounts also
                ' sets the result, even when the converted figure matches.
                If foreignRateToUse = 1D AndAlso FULL_NET_AMOUNT <> BASE_FULL_NET Then
                    result = True
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' False when there is no parent. Otherwise it defers to the parent's isOrder.
        ''' </summary>
        Friend ReadOnly Property isOrder As Boolean
            Get
                Return parentDocument IsNot Nothing AndAlso parentDocument.isOrder
            End Get
        End Property

        ''' <summary>
        ''' True when STOCK_CODE equals any of the four table strings. The same first string is the
        ''' one isMessage tests and projectIsPossible excludes.
        ''' </summary>
        Public ReadOnly Property isSpecialOrMessage As Boolean
            Get
                Return New String() {StringTable.GetString(-54300198), StringTable.GetString(-54413646), StringTable.GetString(-54413651), StringTable.GetString(-54337892)}.Contains(STOCK_CODE)
            End Get
        End Property

        Friend ReadOnly Property isMessage As Boolean
            Get
                Return STOCK_CODE = StringTable.GetString(-54300198)
            End Get
        End Property

        ''' <summary>
        ''' Undiscounted line total. For example, 4 * 2.50 = 10.
        ''' </summary>
        Friend ReadOnly Property totalOrderPrice As Decimal
            Get
                Return QTY_ORDER * UNIT_PRICE
            End Get
        End Property
#End Region

#End Region

#Region "Methods"
        ''' <summary>
        ''' On the service path only comment1 is kept, moved into serviceItemText, and comment2 is
        ''' dropped. On the other path both go into COMMENT_1 and COMMENT_2.
        ''' </summary>
        Friend Sub changeInComments(comment1 As String, comment2 As String)
            If isServiceDocumentOrServiceProduct() Then
                serviceItemText = comment1
                COMMENT_1 = String.Empty
                COMMENT_2 = String.Empty
            Else
                COMMENT_1 = comment1
                COMMENT_2 = comment2
            End If
        End Sub

        ''' <summary>
        ''' For parent STATUS 2 or 6, allocation and despatch are set to the undelivered quantity.
        ''' For example, ordered 10 and delivered 4 gives 6, and the result goes negative if more
        ''' was delivered than ordered. Any other status zeroes both.
        ''' </summary>
        Friend Sub setAllocationAndNextDeliveryValuesAccordingToPurchaseOrderStatus()
            If parentDocument.STATUS = 2 Or parentDocument.STATUS = 6 Then
                Dim outstanding As Decimal = QTY_ORDER - QTY_DELIVERED
                QTY_ALLOCATED = outstanding
                QTY_DESPATCH = outstanding
            Else
                QTY_ALLOCATED = 0D
                QTY_DESPATCH = 0D
            End If
        End Sub

        ''' <summary>
        ''' isFlagged must be set first: the getter reads the old number, dropping any old marker,
        ''' and the setter then appends the marker according to the new flag. A stored number above
        ''' QTY_ORDER is rewritten as 0.
        ''' </summary>
        Friend Sub setFlag(flagValue As Boolean)
            isFlagged = flagValue
            setNumberCurrentlyExpanded(CDec(getNumberCurrentlyExpanded()))
        End Sub

        ''' <summary>
        ''' Has a side effect: it sets isFlagged from the last character of JOB_REFERENCE and
        ''' returns it boxed. A null or empty reference gives False.
        ''' </summary>
        Friend Function getFlagValueFromJobReference() As Object
            Dim jobReference As String = JOB_REFERENCE
            isFlagged = jobReference IsNot Nothing AndAlso jobReference.Length > 0 AndAlso CStr(jobReference.Last()) = StringTable.GetString(-54413660)
            Return isFlagged
        End Function

        ''' <summary>
        ''' Removes one trailing marker, then parses the rest with the current culture. A null value
        ''' or unparseable text gives 0 through the empty Catch. For example, "3" plus the marker
        ''' with QTY_ORDER 5 gives 3, and "7" gives 0.
        ''' </summary>
        Friend Function getNumberCurrentlyExpanded() As Object
            Dim jobReference As String = JOB_REFERENCE
            If jobReference IsNot Nothing AndAlso jobReference.Length > 0 AndAlso CStr(jobReference.Last()) = StringTable.GetString(-54413660) Then
                jobReference = jobReference.Substring(0, jobReference.Length - 1)
            End If
            Dim numberExpanded As Decimal = 0D
            Try
                numberExpanded = Decimal.Parse(jobReference)
            Catch ex As Exception
            End Try
            If numberExpanded > QTY_ORDER Then
                numberExpanded = 0D
            End If
            Return numberExpanded
        End Function

        ''' <summary>
        ''' Writes the number with CStr (current culture) and then the marker when the line is
        ''' flagged. getNumberCurrentlyExpanded reads this format back.
        ''' </summary>
        Friend Sub setNumberCurrentlyExpanded(numberCurrentlyExpanded As Decimal)
            JOB_REFERENCE = CStr(numberCurrentlyExpanded)
            If isFlagged Then
                JOB_REFERENCE &= StringTable.GetString(-54413660)
            End If
        End Sub

        ''' <summary>
        ''' Creates a new line under the same parent and copies the database columns plus
        ''' serviceItemText, supplierAccountRef and isPrepayItem. Discount parts, override flags and
        ''' the other Friend state keep their defaults in the copy.
        ''' </summary>
        Public Function Clone() As Object
            Dim copy As New LineItem(parentDocument)
            copy.ADD_DISC_RATE = ADD_DISC_RATE
            copy.BASE_FULL_NET = BASE_FULL_NET
            copy.BASE_NET = BASE_NET
            copy.BASE_TAX = BASE_TAX
            copy.COMMENT_1 = COMMENT_1
            copy.COMMENT_2 = COMMENT_2
            copy.COST_CODE_ID = COST_CODE_ID
            copy.DELIVERY_DATE = DELIVERY_DATE
            copy.DEPT_NUMBER = DEPT_NUMBER
            copy.DESCRIPTION = DESCRIPTION
            copy.DISCOUNT_AMOUNT = DISCOUNT_AMOUNT
            copy.DISCOUNT_RATE = DISCOUNT_RATE
            ' Reading DUE_DATE may throw. In that case the copy gets Date.MinValue instead of
            ' failing the whole clone.
            Try
                copy.DUE_DATE = DUE_DATE
            Catch ex As Exception
                copy.DUE_DATE = Date.MinValue
            End Try
            copy.EXT_ORDER_LINE_REF = EXT_ORDER_LINE_REF
            copy.EXT_ORDER_REF = EXT_ORDER_REF
            copy.FULL_NET_AMOUNT = FULL_NET_AMOUNT
            copy.FUND_NUMBER = FUND_NUMBER
            copy.INVOICE_NUMBER = INVOICE_NUMBER
            copy.ITEM_NUMBER = ITEM_NUMBER
            copy.ITEMID = ITEMID
            copy.JOB_REFERENCE = JOB_REFERENCE
            copy.NET_AMOUNT = NET_AMOUNT
            copy.NEXT_ITEM = NEXT_ITEM
            copy.NOMINAL_CODE = NOMINAL_CODE
            copy.OFFSET = OFFSET
            copy.PREV_ITEM = PREV_ITEM
            copy.PROJECT_ID = PROJECT_ID
            copy.QTY_ALLOCATED = QTY_ALLOCATED
            copy.QTY_DELIVERED = QTY_DELIVERED
            copy.QTY_DESPATCH = QTY_DESPATCH
            copy.QTY_INTRASTAT_CONFIRMED = QTY_INTRASTAT_CONFIRMED
            ' Uses the line's own documentType, which may come from the parent. Lines of other
            ' types leave QTY_INVOICED at its default in the copy.
            If documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
                copy.QTY_INVOICED = QTY_INVOICED
            End If
            copy.QTY_ORDER = QTY_ORDER
            copy.SERVICE_FILE = SERVICE_FILE
            copy.SERVICE_FILE_SIZE = SERVICE_FILE_SIZE
            copy.SERVICE_FLAG = SERVICE_FLAG
            copy.SERVICE_ITEM_LINES = SERVICE_ITEM_LINES
            copy.STOCK_CODE = STOCK_CODE
            copy.TAX_AMOUNT = TAX_AMOUNT
            copy.TAX_CODE = TAX_CODE
            copy.TAX_FLAG = TAX_FLAG
            copy.TAX_RATE = TAX_RATE
            copy.TEXT = TEXT
            copy.UNIT_OF_SALE = UNIT_OF_SALE
            copy.UNIT_PRICE = UNIT_PRICE
            copy.serviceItemText = serviceItemText
            copy.supplierAccountRef = supplierAccountRef
            copy.isPrepayItem = isPrepayItem
            Return copy
        End Function

        ''' <summary>
        ''' Maps the parent's document type to a table name. Any type other than the three listed
        ''' throws FatalException.
        ''' </summary>
        Private Function getLineItemTableName() As String
            Dim tableName As String
            Select Case parentDocument.documentType
                Case LedgerDocumentFunctions.SageDocumentType.INVOICE
                    tableName = StringTable.GetString(-54385183)
                Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
                    tableName = StringTable.GetString(-54311163)
                Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
                    tableName = StringTable.GetString(-54352605)
                Case Else
                    Throw New AdvantageCommonCode.FatalException(StringTable.GetString(-54413668))
            End Select
            Return tableName
        End Function

        ''' <summary>
        ''' An unrecognized type leaves loaded False, so loadLineItems is still called before the
        ''' second Select throws.
        ''' </summary>
        Friend Shared Function getLineItems(documentType As LedgerDocumentFunctions.SageDocumentType, connectionMode As Constants.ConnectionMode, forceReload As Boolean) As List(Of LineItem)
            Dim loaded As Boolean = False
            Dim lineItems As List(Of LineItem)
            Select Case documentType
                Case LedgerDocumentFunctions.SageDocumentType.INVOICE
                    loaded = invoiceLineItemsLoaded
                Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
                    loaded = salesOrderLineItemsLoaded
                Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
                    loaded = purchaseOrderLineItemsLoaded
            End Select
            ' Or evaluates both sides. forceReload reloads even a list that is already cached.
            If forceReload Or Not loaded Then
                loadLineItems(documentType, connectionMode)
            End If
            ' Each lock covers only reading the shared field. The caller gets that same list
            ' object, not a copy.
            Select Case documentType
                Case LedgerDocumentFunctions.SageDocumentType.INVOICE
                    SyncLock invoiceLineItemLock
                        lineItems = invoiceLineItems
                    End SyncLock
                Case LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
                    SyncLock salesOrderLineItemLock
                        lineItems = salesOrderLineItems
                    End SyncLock
                Case LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
                    SyncLock purchaseOrderLineItemLock
                        lineItems = purchaseOrderLineItems
                    End SyncLock
                Case Else
                    Throw New AdvantageCommonCode.FatalException(StringTable.GetString(-54413585))
            End Select
            Return lineItems
        End Function
#End Region

    End Class
#End Region

End Module
