''' <summary>
''' Decodes fixed-layout byte records into invoice, sales order, line item, stock product and
''' account objects. Each field is read at a fixed byte offset through shared layout readers, and
''' every text field is trimmed. BuildInvoice and BuildSalesOrder fill the document header first.
''' Unless told to skip them, they then pass the populated header to
''' LineItemFunctions.LineItem.loadLineItemsForLedgerDocument to attach its lines, and BuildLineItem
''' decodes one line per call. BuildProductCode and BuildAccountRecord throw InvalidRecordException
''' for an empty key or one containing character 255, before any other field is read. None of the
''' methods keeps state between calls.
''' </summary>
Module LedgerRecordReader
    ''' <summary>
    ''' Converts a Sage 50 invoice to an Invoice object
    ''' </summary>
    Friend Function BuildInvoice(ByVal INVOICE_NUMBER As Integer, ByVal dataIn() As Byte, excludeLineItems As Boolean) As SalesInvoiceFunctions.Invoice
        ' The invoice number comes from the caller rather than from dataIn, and the same value is
        ' copied into both number fields.
        Dim invoiceRecord As New SalesInvoiceFunctions.Invoice
        invoiceRecord.INVOICE_NUMBER = INVOICE_NUMBER
        invoiceRecord.INVOICE_NUMBER_FOR_INVOICES = INVOICE_NUMBER

        ' Text fields are fixed-width slots read by offset and length, then stripped of leading
        ' and trailing whitespace. The address slots are 60 bytes at a 61-byte stride (74, 135,
        ' 196, 257, 318), so one byte separates each slot.
        invoiceRecord.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(dataIn, 4, 8).Trim
        invoiceRecord.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(dataIn, 74, 60).Trim
        invoiceRecord.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(dataIn, 135, 60).Trim
        invoiceRecord.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(dataIn, 196, 60).Trim
        invoiceRecord.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(dataIn, 257, 60).Trim
        invoiceRecord.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(dataIn, 318, 60).Trim
        ' Amounts are 8-byte doubles packed back to back: ITEMS_NET at 1253, ITEMS_TAX at 1261,
        ' SETTLEMENT_DISC_RATE at 1269, AMOUNT_PREPAID at 1277 and CARR_NET at 1285, each 8 bytes
        ' after the last.
        invoiceRecord.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(dataIn, 1277)
        invoiceRecord.BANK_CODE = Sage50FileLayout.ReadCp1252String(dataIn, 1171, 8).Trim
        invoiceRecord.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(dataIn, 1333)
        invoiceRecord.BASE_CARR_NET = Sage50FileLayout.ReadDouble(dataIn, 1341)
        invoiceRecord.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(dataIn, 1349)
        invoiceRecord.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataIn, 1785)
        invoiceRecord.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(dataIn, 1325)
        invoiceRecord.BASE_TOT_NET = Sage50FileLayout.ReadDouble(dataIn, 1309)
        invoiceRecord.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(dataIn, 1317)
        invoiceRecord.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(dataIn, 1373)
        invoiceRecord.CARR_NET = Sage50FileLayout.ReadDouble(dataIn, 1285)
        invoiceRecord.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(dataIn, 1162, 8).Trim
        invoiceRecord.CARR_TAX = Sage50FileLayout.ReadDouble(dataIn, 1293)
        invoiceRecord.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(dataIn, 1371)
        invoiceRecord.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(dataIn, 745, 30).Trim
        ' Single-byte codes are indexed straight out of the buffer without a helper, so they
        ' always hold 0 to 255.
        invoiceRecord.CURRENCYID = dataIn(1420)
        invoiceRecord.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(dataIn, 1301)
        invoiceRecord.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(dataIn, 856, 60).Trim
        invoiceRecord.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(dataIn, 917, 30).Trim
        invoiceRecord.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(dataIn, 440, 60).Trim
        invoiceRecord.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(dataIn, 501, 60).Trim
        invoiceRecord.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(dataIn, 562, 60).Trim
        invoiceRecord.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(dataIn, 623, 60).Trim
        invoiceRecord.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(dataIn, 684, 60).Trim
        invoiceRecord.DELETED_FLAG = Sage50FileLayout.ReadInt16(dataIn, 1458)
        invoiceRecord.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(dataIn, 379, 60).Trim
        invoiceRecord.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(dataIn, 1663, 60).Trim
        invoiceRecord.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(dataIn, 1724, 60).Trim
        ' DISCOUNT_TYPE, INVOICE_TYPE_CODE and PAYMENT_TYPE are adjacent single bytes at 1250 to
        ' 1252, immediately before ITEMS_NET at 1253.
        invoiceRecord.DISCOUNT_TYPE = dataIn(1251)
        invoiceRecord.EURO_GROSS = Sage50FileLayout.ReadDouble(dataIn, 1422)
        invoiceRecord.EURO_RATE = Sage50FileLayout.ReadDouble(dataIn, 1430)
        invoiceRecord.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(dataIn, 1454)
        invoiceRecord.FIRST_ITEM = Sage50FileLayout.ReadInt32(dataIn, 1383)
        invoiceRecord.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(dataIn, 1438)
        invoiceRecord.FOREIGN_RATE = Sage50FileLayout.ReadDouble(dataIn, 1446)
        invoiceRecord.GDN_NUMBER = 0 '  Not implemented in Accounts module
        invoiceRecord.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(dataIn, 1377)
        invoiceRecord.INVOICE_DATE = Sage50FileLayout.ReadDate(dataIn, 1365)
        invoiceRecord.INVOICE_TYPE_CODE = dataIn(1250)
        invoiceRecord.ITEMS_NET = Sage50FileLayout.ReadDouble(dataIn, 1253)
        invoiceRecord.ITEMS_TAX = Sage50FileLayout.ReadDouble(dataIn, 1261)
        invoiceRecord.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataIn, 1538)
        invoiceRecord.NAME = Sage50FileLayout.ReadCp1252String(dataIn, 13, 60).Trim
        invoiceRecord.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(dataIn, 1602, 60).Trim
        invoiceRecord.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataIn, 1586)
        invoiceRecord.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(dataIn, 1594)
        invoiceRecord.NOTES_1 = Sage50FileLayout.ReadCp1252String(dataIn, 948, 60).Trim
        invoiceRecord.NOTES_2 = Sage50FileLayout.ReadCp1252String(dataIn, 1009, 60).Trim
        invoiceRecord.NOTES_3 = Sage50FileLayout.ReadCp1252String(dataIn, 1070, 60).Trim
        ' The 7-byte slot at 787 is kept here as ORDER_NUMBER text, while BuildSalesOrder reads
        ' the same slot into INVOICE_NUMBER.
        invoiceRecord.ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(dataIn, 787, 7).Trim
        invoiceRecord.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(dataIn, 1131, 30).Trim
        invoiceRecord.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(dataIn, 1526)
        invoiceRecord.PAYMENT_TYPE = dataIn(1252)
        invoiceRecord.POSTED_CODE = dataIn(1950)
        invoiceRecord.PRINTED_CODE = dataIn(1949)
        ' Only the two record timestamps are guarded. If either read throws, the field falls back
        ' to 30 December 1899, the value DateTime.FromOADate(0) yields, so a bad timestamp does
        ' not abort the invoice. Every other read still lets its exception escape to the caller.
        Try
            invoiceRecord.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(dataIn, 1968)
        Catch ex As Exception
            invoiceRecord.RECORD_CREATE_DATE = New DateTime(1899, 12, 30)
        End Try

        ' Guarded separately so a failure on the creation date does not prevent the modification
        ' date from being read.
        Try
            invoiceRecord.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(dataIn, 1976)
        Catch ex As Exception
            invoiceRecord.RECORD_MODIFY_DATE = New DateTime(1899, 12, 30)
        End Try
        invoiceRecord.SEND_VIA_EMAIL = dataIn(1574)
        invoiceRecord.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(dataIn, 1269)
        invoiceRecord.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(dataIn, 1367)
        invoiceRecord.STATUS = dataIn(1951)
        invoiceRecord.TAKEN_BY = Sage50FileLayout.ReadCp1252String(dataIn, 795, 60).Trim
        invoiceRecord.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataIn, 1530)

        ' Lines are loaded only after every header field is assigned, because the loader receives
        ' this populated record. Passing excludeLineItems as True leaves lineItems untouched.
        If Not excludeLineItems Then
            invoiceRecord.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(invoiceRecord, Nothing)
        End If

        Return invoiceRecord
    End Function

    ''' <summary>
    ''' Converts a Sage 50 invoice line to a Line Item object
    ''' </summary>
    Friend Function BuildLineItem(ByVal dataIn() As Byte, documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem
        ' Unlike the header builders, this reads every field from dataIn, including its own
        ' INVOICE_NUMBER at 305 and ITEM_NUMBER at 309. Only the document type comes from the
        ' caller.
        Dim line As New LineItemFunctions.LineItem
        line.documentType = documentType
        line.ADD_DISC_RATE = Sage50FileLayout.ReadDouble(dataIn, 348)
        line.BASE_FULL_NET = Sage50FileLayout.ReadDouble(dataIn, 356)
        line.BASE_NET = Sage50FileLayout.ReadDouble(dataIn, 364)
        line.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataIn, 556)
        line.BASE_TAX = Sage50FileLayout.ReadDouble(dataIn, 372)
        line.COMMENT_1 = Sage50FileLayout.ReadCp1252String(dataIn, 92, 60).Trim
        line.COMMENT_2 = Sage50FileLayout.ReadCp1252String(dataIn, 153, 60).Trim
        line.COST_CODE_ID = Sage50FileLayout.ReadInt32(dataIn, 510)
        line.DELIVERY_DATE = Sage50FileLayout.ReadDate(dataIn, 287)
        line.DEPT_NUMBER = Sage50FileLayout.ReadInt16(dataIn, 390)
        ' Description and both comments share the 60-byte, 61-stride slot pattern: 31, 92 and 153.
        line.DESCRIPTION = Sage50FileLayout.ReadCp1252String(dataIn, 31, 60).Trim
        line.DISCOUNT_AMOUNT = Sage50FileLayout.ReadDouble(dataIn, 279)
        line.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(dataIn, 271)
        line.DUE_DATE = Sage50FileLayout.ReadDate(dataIn, 538)
        line.EXT_ORDER_LINE_REF = Sage50FileLayout.ReadInt32(dataIn, 502)
        line.EXT_ORDER_REF = Sage50FileLayout.ReadCp1252String(dataIn, 471, 30).Trim
        line.FULL_NET_AMOUNT = Sage50FileLayout.ReadDouble(dataIn, 324)
        line.FUND_NUMBER = Sage50FileLayout.ReadInt32(dataIn, 534)
        line.INVOICE_NUMBER = Sage50FileLayout.ReadInt32(dataIn, 305)
        line.ITEM_NUMBER = Sage50FileLayout.ReadInt16(dataIn, 309)
        line.ITEMID = Sage50FileLayout.ReadInt32(dataIn, 540)
        line.JOB_REFERENCE = Sage50FileLayout.ReadCp1252String(dataIn, 402, 60).Trim
        line.NET_AMOUNT = Sage50FileLayout.ReadDouble(dataIn, 332)
        line.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataIn, 544)
        ' NEXT_ITEM and PREV_ITEM are stored as read; this method does not follow them to other
        ' lines.
        line.NEXT_ITEM = Sage50FileLayout.ReadInt32(dataIn, 398)
        line.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(dataIn, 380, 8).Trim
        line.OFFSET = Sage50FileLayout.ReadInt32(dataIn, 312)
        line.PREV_ITEM = Sage50FileLayout.ReadInt32(dataIn, 394)
        line.PROJECT_ID = Sage50FileLayout.ReadInt32(dataIn, 506)
        line.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(dataIn, 231)
        line.QTY_DELIVERED = Sage50FileLayout.ReadDouble(dataIn, 239)
        line.QTY_DESPATCH = Sage50FileLayout.ReadDouble(dataIn, 247)
        line.QTY_INTRASTAT_CONFIRMED = Sage50FileLayout.ReadDouble(dataIn, 289)
        ' QTY_INVOICED is decoded only for purchase order lines; for any other document type it
        ' keeps whatever value a new LineItem starts with.
        If documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
            line.QTY_INVOICED = Sage50FileLayout.ReadDouble(dataIn, 463)
        End If
        line.QTY_ORDER = Sage50FileLayout.ReadDouble(dataIn, 223)
        ' SERVICE_FLAG and TAX_FLAG are raw single bytes, taken without conversion.
        line.SERVICE_FLAG = dataIn(311)
        line.SERVICE_ITEM_LINES = Sage50FileLayout.ReadInt32(dataIn, 287)
        ' The stock code occupies the first 30 bytes of the line record.
        line.STOCK_CODE = Sage50FileLayout.ReadCp1252String(dataIn, 0, 30).Trim
        line.TAX_AMOUNT = Sage50FileLayout.ReadDouble(dataIn, 340)
        line.TAX_CODE = Sage50FileLayout.ReadInt16(dataIn, 392)
        line.TAX_FLAG = dataIn(389)
        line.TAX_RATE = Sage50FileLayout.ReadDouble(dataIn, 316)
        line.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(dataIn, 214, 8).Trim
        line.UNIT_PRICE = Sage50FileLayout.ReadDouble(dataIn, 255)

        ' Service text is looked up only for a positive OFFSET, so a zero or negative offset
        ' leaves serviceItemText unset and skips the extra call.
        If line.OFFSET > 0 Then
            line.serviceItemText = LineItemFunctions.LineItem.getServiceItemText(line.OFFSET)
        End If

        ' Gross is net plus tax, rounded to two decimals with Math.Round's default
        ' round-half-to-even. For example, NET 10.004 and TAX 2.003 sum to 12.007, stored as
        ' 12.01.
        line.grossAmount = Math.Round((line.NET_AMOUNT + line.TAX_AMOUNT), 2)

        ' Every line built here is flagged as existing in accounts, since it was decoded from a
        ' stored record.
        line.existsInAccounts = True
        Return line
    End Function
#Region "Stock Items"
    Friend Function BuildProductCode(ByVal dataIn() As Byte, stockCode As String) As ProductFunctions.ProductCode
        Dim product As New ProductFunctions.ProductCode
        product.STOCK_CODE = stockCode
        ' The caller's stock code is validated before any byte is read, so an empty code or one
        ' containing character 255 throws and no partial product is returned. Because Or does not
        ' short-circuit, both tests always run, and a Nothing stockCode raises
        ' NullReferenceException instead.
        If product.STOCK_CODE.Contains(Chr(255)) Or product.STOCK_CODE.Equals("") Then
            Throw New InvalidRecordException("Invalid stock code.")
        End If
        product.ASSEMBLY_LEVEL = Sage50FileLayout.ReadInt16(dataIn, 3875)
        product.AVERAGE_COST_PRICE = Sage50FileLayout.ReadDouble(dataIn, 5319)
        product.CUSTOM_1 = Sage50FileLayout.ReadCp1252String(dataIn, 3954, 60).Trim
        product.CUSTOM_2 = Sage50FileLayout.ReadCp1252String(dataIn, 4015, 60).Trim
        product.CUSTOM_3 = Sage50FileLayout.ReadCp1252String(dataIn, 4076, 60).Trim
        product.DEPT_NUMBER = Sage50FileLayout.ReadInt16(dataIn, 3871)
        product.DESCRIPTION = Sage50FileLayout.ReadCp1252String(dataIn, 31, 60).Trim
        ' INACTIVE_FLAG is forced to 0 rather than decoded from dataIn.
        product.INACTIVE_FLAG = 0
        product.ITEM_TYPE = dataIn(3870)
        product.LINK_LEVEL = Sage50FileLayout.ReadInt16(dataIn, 3877)
        product.LAST_PURCHASE_PRICE = Sage50FileLayout.ReadDouble(dataIn, 5319)
        product.LOCATION = Sage50FileLayout.ReadCp1252String(dataIn, 136, 16).Trim
        product.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(dataIn, 101, 8).Trim
        product.PURCHASE_NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(dataIn, 5231, 8).Trim
        product.PURCHASE_REF = Sage50FileLayout.ReadCp1252String(dataIn, 110, 8).Trim
        product.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(dataIn, 5351)
        product.QTY_IN_STOCK = Sage50FileLayout.ReadDouble(dataIn, 5335)
        product.QTY_ON_ORDER = Sage50FileLayout.ReadDouble(dataIn, 5343)
        product.SALES_PRICE = Sage50FileLayout.ReadDouble(dataIn, 1734)
        product.STOCK_CAT = Sage50FileLayout.ReadInt16(dataIn, 3879)
        product.SUPPLIER_PART_NUMBER = Sage50FileLayout.ReadCp1252String(dataIn, 119, 16).Trim
        product.TAX_CODE = Sage50FileLayout.ReadInt16(dataIn, 3873)
        product.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(dataIn, 92, 8).Trim

        ' The components dictionary is created only when absent and is keyed by the 1-based slot
        ' number of each component.
        If product.components Is Nothing Then product.components = New Dictionary(Of Integer, ProductFunctions.BomComponent)

        product.isBom = False
        ' Scans up to 50 component slots. Codes are 30-byte slots at a 31-byte stride from 153,
        ' and quantities are 8-byte doubles from 2550. Slot 1 reads 153 and 2550, slot 2 reads 184
        ' and 2558, and slot 50 reads 1672 and 2942. The scan stops at the first blank code, so no
        ' slot after a gap is read, and isBom turns True once a non-blank code is added.
        For i As Integer = 1 To 50
            Dim componentCode As String = Sage50FileLayout.ReadCp1252String(dataIn, 153 + (i - 1) * 31, 30).Trim
            If componentCode = "" Then Exit For

            ' The stored double is converted implicitly to Decimal before being kept in the
            ' BomComponent.
            Dim quantity As Decimal = Sage50FileLayout.ReadDouble(dataIn, 2550 + (i - 1) * 8)
            product.components.Add(i, New ProductFunctions.BomComponent(componentCode, quantity))
            If Not product.isBom Then
                If Not componentCode = "" Then
                    product.isBom = True
                End If
            End If
        Next

        ' Creates five discount tables with codes from Chr(64 + index), giving A through E, each
        ' with ten breaks.
        For discountTableIndex As Integer = 1 To 5
            Dim tableCode As String = Chr(64 + discountTableIndex)
            product.addDiscountTable(tableCode)

            For discountBreakIndex As Integer = 1 To 10
                ' Breaks are stored table by table in two parallel runs of 50 doubles, quantities
                ' from 1750 and percentages from 2150. For table C break 3 the index is (3 - 1) *
                ' 10 + 3 - 1 = 22, so quantity is read at 1926 and percent at 2326. Break E 10 has
                ' index 49, reading 2142 and 2542, so the quantity run ends exactly where the
                ' percentages begin.
                Dim discountBreakArrayIndex As Integer = (discountTableIndex - 1) * 10 + discountBreakIndex - 1
                Dim discountBreakQuantity As Double = Sage50FileLayout.ReadDouble(dataIn, 1750 + 8 * discountBreakArrayIndex)
                Dim discountBreakPercent As Double = Sage50FileLayout.ReadDouble(dataIn, 2150 + 8 * discountBreakArrayIndex)

                product.setDiscountBreak(tableCode, discountBreakIndex, discountBreakQuantity, discountBreakPercent)
            Next discountBreakIndex
        Next discountTableIndex

        ' The new_ fields start equal to the loaded code and description.
        product.new_STOCK_CODE = product.STOCK_CODE
        product.new_DESCRIPTION = product.DESCRIPTION

        ' fullyLoaded is set only after every component and discount break has been filled.
        product.fullyLoaded = True
        Return product
    End Function
#End Region

#Region "Contacts"
    Friend Function BuildAccountRecord(ByVal dataIn() As Byte) As ImportHelpers.ImportRecord
        Dim accountRecord As New ImportHelpers.ImportRecord
        ' The account reference is the 11-byte slot at offset 0 and is checked first. An empty
        ' reference or one containing character 255 throws InvalidRecordException before any other
        ' field is read.
        accountRecord.AccountReference = Sage50FileLayout.ReadCp1252String(dataIn, 0, 11).Trim
        If accountRecord.AccountReference.Contains(Chr(255)) Or accountRecord.AccountReference.Equals("") Then
            Throw New InvalidRecordException("Invalid stock code.")
        End If
        accountRecord.Name = Sage50FileLayout.ReadCp1252String(dataIn, 97, 8).Trim
        accountRecord.Analysis2 = Sage50FileLayout.ReadCp1252String(dataIn, 949, 60).Trim
        accountRecord.Address1 = Sage50FileLayout.ReadCp1252String(dataIn, 106, 60).Trim
        accountRecord.Address2 = Sage50FileLayout.ReadCp1252String(dataIn, 167, 60).Trim
        accountRecord.Address3 = Sage50FileLayout.ReadCp1252String(dataIn, 228, 60).Trim
        accountRecord.Address4 = Sage50FileLayout.ReadCp1252String(dataIn, 289, 60).Trim
        accountRecord.Address5 = Sage50FileLayout.ReadCp1252String(dataIn, 350, 60).Trim
        accountRecord.Analysis1 = Sage50FileLayout.ReadCp1252String(dataIn, 411, 60).Trim
        accountRecord.Analysis3 = Sage50FileLayout.ReadCp1252String(dataIn, 472, 60).Trim
        accountRecord.Analysis4 = Sage50FileLayout.ReadCp1252String(dataIn, 533, 60).Trim
        accountRecord.Analysis5 = Sage50FileLayout.ReadCp1252String(dataIn, 594, 60).Trim
        accountRecord.StockCode = Sage50FileLayout.ReadCp1252String(dataIn, 655, 60).Trim
        accountRecord.JobReference = Sage50FileLayout.ReadCp1252String(dataIn, 716, 60).Trim
        accountRecord.TakenBy = Sage50FileLayout.ReadCp1252String(dataIn, 777, 60).Trim
        ' The record number is a 32-bit integer at 1476, passed through SetRecordNumber rather
        ' than assigned directly.
        accountRecord.SetRecordNumber(Sage50FileLayout.ReadInt32(dataIn, 1476))
        Return accountRecord
    End Function
#End Region
#Region "Sales Orders"
    ''' <summary>
    ''' Uses BuildInvoice's header layout offset for offset, with these differences: it fixes
    ''' documentType to SALES_ORDER, reads INTRASTAT_STATUS, QUOTE_EXPIRY and QUOTE_STATUS, stores
    ''' the 7-byte slot at 787 as INVOICE_NUMBER text, and computes grossTotal.
    ''' </summary>
    Friend Function BuildSalesOrder(ByVal ORDER_NUMBER As Integer, ByVal dataIn() As Byte, excludeLineItems As Boolean) As SalesOrderFunctions.SalesOrder
        Dim orderRecord As New SalesOrderFunctions.SalesOrder

        orderRecord.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
        orderRecord.ORDER_NUMBER = ORDER_NUMBER
        orderRecord.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(dataIn, 4, 8).Trim
        orderRecord.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(dataIn, 74, 60).Trim
        orderRecord.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(dataIn, 135, 60).Trim
        orderRecord.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(dataIn, 196, 60).Trim
        orderRecord.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(dataIn, 257, 60).Trim
        orderRecord.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(dataIn, 318, 60).Trim
        orderRecord.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(dataIn, 1277)
        orderRecord.BANK_CODE = Sage50FileLayout.ReadCp1252String(dataIn, 1171, 8).Trim
        orderRecord.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(dataIn, 1333)
        orderRecord.BASE_CARR_NET = Sage50FileLayout.ReadDouble(dataIn, 1341)
        orderRecord.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(dataIn, 1349)
        orderRecord.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataIn, 1785)
        orderRecord.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(dataIn, 1325)
        orderRecord.BASE_TOT_NET = Sage50FileLayout.ReadDouble(dataIn, 1309)
        orderRecord.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(dataIn, 1317)
        orderRecord.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(dataIn, 1373)
        orderRecord.CARR_NET = Sage50FileLayout.ReadDouble(dataIn, 1285)
        orderRecord.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(dataIn, 1162, 8).Trim
        orderRecord.CARR_TAX = Sage50FileLayout.ReadDouble(dataIn, 1293)
        orderRecord.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(dataIn, 1371)
        orderRecord.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(dataIn, 745, 30).Trim
        orderRecord.CURRENCYID = dataIn(1420)
        orderRecord.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(dataIn, 1301)
        orderRecord.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(dataIn, 856, 60).Trim
        orderRecord.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(dataIn, 917, 30).Trim
        orderRecord.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(dataIn, 440, 60).Trim
        orderRecord.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(dataIn, 501, 60).Trim
        orderRecord.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(dataIn, 562, 60).Trim
        orderRecord.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(dataIn, 623, 60).Trim
        orderRecord.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(dataIn, 684, 60).Trim
        orderRecord.DELETED_FLAG = Sage50FileLayout.ReadInt16(dataIn, 1458)
        orderRecord.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(dataIn, 379, 60).Trim
        orderRecord.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(dataIn, 1663, 60).Trim
        orderRecord.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(dataIn, 1724, 60).Trim
        orderRecord.DISCOUNT_TYPE = dataIn(1251)
        orderRecord.EURO_GROSS = Sage50FileLayout.ReadDouble(dataIn, 1422)
        orderRecord.EURO_RATE = Sage50FileLayout.ReadDouble(dataIn, 1430)
        orderRecord.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(dataIn, 1454)
        orderRecord.FIRST_ITEM = Sage50FileLayout.ReadInt32(dataIn, 1383)
        orderRecord.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(dataIn, 1438)
        orderRecord.FOREIGN_RATE = Sage50FileLayout.ReadDouble(dataIn, 1446)
        orderRecord.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(dataIn, 1952)
        orderRecord.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(dataIn, 787, 7).Trim
        orderRecord.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(dataIn, 1377)
        orderRecord.ITEMS_NET = Sage50FileLayout.ReadDouble(dataIn, 1253)
        orderRecord.ITEMS_TAX = Sage50FileLayout.ReadDouble(dataIn, 1261)
        orderRecord.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataIn, 1538)
        orderRecord.NAME = Sage50FileLayout.ReadCp1252String(dataIn, 13, 60).Trim
        orderRecord.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(dataIn, 1602, 60).Trim
        orderRecord.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataIn, 1586)
        orderRecord.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(dataIn, 1594)
        orderRecord.NOTES_1 = Sage50FileLayout.ReadCp1252String(dataIn, 948, 60).Trim
        orderRecord.NOTES_2 = Sage50FileLayout.ReadCp1252String(dataIn, 1009, 60).Trim
        orderRecord.NOTES_3 = Sage50FileLayout.ReadCp1252String(dataIn, 1070, 60).Trim
        orderRecord.ORDER_DATE = Sage50FileLayout.ReadDate(dataIn, 1365)
        orderRecord.ORDER_TYPE = dataIn(1250)
        orderRecord.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(dataIn, 1131, 30).Trim
        orderRecord.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(dataIn, 1526)
        orderRecord.PAYMENT_TYPE = dataIn(1252)
        orderRecord.PRINTED_CODE = dataIn(1949)
        orderRecord.QUOTE_EXPIRY = Sage50FileLayout.ReadDate(dataIn, 1556)
        orderRecord.QUOTE_STATUS = Sage50FileLayout.ReadInt16(dataIn, 1558)
        ' Unlike BuildInvoice, these timestamp reads are unguarded, so an exception from either
        ' one propagates and no order is returned.
        orderRecord.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(dataIn, 1968)
        orderRecord.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(dataIn, 1976)
        orderRecord.SEND_VIA_EMAIL = dataIn(1574)
        orderRecord.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(dataIn, 1269)
        orderRecord.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(dataIn, 1367)
        orderRecord.STATUS = dataIn(1951)
        orderRecord.TAKEN_BY = Sage50FileLayout.ReadCp1252String(dataIn, 795, 60).Trim
        orderRecord.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(dataIn, 1530)

        ' grossTotal adds only item net and item tax, with no carriage and no rounding; ITEMS_NET
        ' 100.00 and ITEMS_TAX 20.00 give 120.00.
        orderRecord.grossTotal = orderRecord.ITEMS_NET + orderRecord.ITEMS_TAX

        ' As in BuildInvoice, lines are attached only after the header is complete, since the
        ' loader receives this record.
        If Not excludeLineItems Then
            orderRecord.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(orderRecord, Nothing)
        End If

        Return orderRecord
    End Function
#End Region

End Module
