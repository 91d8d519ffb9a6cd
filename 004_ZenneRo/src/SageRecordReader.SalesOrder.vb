' Builds a sales order from one order record and the order number the caller supplies. It reads
' the document layout shared with invoices and purchase orders, plus quote expiry and status, a
' DUNS number and net-value discount fields. After deriving grossTotal from item net and tax it
' optionally loads line items through LineItem.loadLineItemsForLedgerDocument. Record dates are
' read without a fallback, so a failing date read aborts the build.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildSalesOrder(_orderNumber As Integer, _data As Byte(), _createBasicRecordOnly As Boolean) As SalesOrderFunctions.SalesOrder

        Dim _salesOrder As New SalesOrderFunctions.SalesOrder

        ' documentType is assigned, not read from the record.
        _salesOrder.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
        _salesOrder.ORDER_NUMBER = _orderNumber
        _salesOrder.ACCOUNT_REF = ReadCp1252String(_data, 4, 8).Trim
        ' Both address blocks use 60-character fields at a 61-byte stride: 74, 135, 196, 257, 318,
        ' and 440 to 684.
        _salesOrder.ADDRESS_1 = ReadCp1252String(_data, 74, 60).Trim
        _salesOrder.ADDRESS_2 = ReadCp1252String(_data, 135, 60).Trim
        _salesOrder.ADDRESS_3 = ReadCp1252String(_data, 196, 60).Trim
        _salesOrder.ADDRESS_4 = ReadCp1252String(_data, 257, 60).Trim
        _salesOrder.ADDRESS_5 = ReadCp1252String(_data, 318, 60).Trim
        ' The amounts from 1253 to 1349 are consecutive doubles; New Decimal throws
        ' OverflowException for NaN, infinite or out-of-range values, ending the build.
        _salesOrder.AMOUNT_PREPAID = New Decimal(ReadDouble(_data, 1277))
        _salesOrder.ANALYSIS_1 = ReadCp1252String(_data, 1943, 30).Trim
        _salesOrder.ANALYSIS_2 = ReadCp1252String(_data, 1974, 30).Trim
        _salesOrder.ANALYSIS_3 = ReadCp1252String(_data, 2005, 30).Trim
        _salesOrder.BANK_CODE = ReadCp1252String(_data, 1171, 8).Trim
        _salesOrder.BASE_AMOUNT_PAID = New Decimal(ReadDouble(_data, 1333))
        _salesOrder.BASE_CARR_NET = New Decimal(ReadDouble(_data, 1341))
        _salesOrder.BASE_CARR_TAX = New Decimal(ReadDouble(_data, 1349))
        _salesOrder.BASE_NETVALUE_DISCOUNT = New Decimal(ReadDouble(_data, 1785))
        _salesOrder.BASE_SETT_DISC_RATE = New Decimal(ReadDouble(_data, 1325))
        _salesOrder.BASE_TOT_NET = New Decimal(ReadDouble(_data, 1309))
        _salesOrder.BASE_TOT_TAX = New Decimal(ReadDouble(_data, 1317))
        _salesOrder.CARR_DEPT_NUMBER = ReadInt16(_data, 1373)
        _salesOrder.CARR_NET = New Decimal(ReadDouble(_data, 1285))
        _salesOrder.CARR_NOM_CODE = ReadCp1252String(_data, 1162, 8).Trim
        _salesOrder.CARR_TAX = New Decimal(ReadDouble(_data, 1293))
        _salesOrder.CARR_TAX_CODE = ReadInt16(_data, 1371)
        _salesOrder.CONTACT_NAME = ReadCp1252String(_data, 745, 30).Trim
        _salesOrder.CURRENCYID = _data(1420)
        _salesOrder.CUST_DISC_RATE = New Decimal(ReadDouble(_data, 1301))
        _salesOrder.CUST_ORDER_NUMBER = ReadCp1252String(_data, 856, 60).Trim
        _salesOrder.CUST_TEL_NUMBER = ReadCp1252String(_data, 917, 30).Trim
        _salesOrder.DEL_ADDRESS_1 = ReadCp1252String(_data, 440, 60).Trim
        _salesOrder.DEL_ADDRESS_2 = ReadCp1252String(_data, 501, 60).Trim
        _salesOrder.DEL_ADDRESS_3 = ReadCp1252String(_data, 562, 60).Trim
        _salesOrder.DEL_ADDRESS_4 = ReadCp1252String(_data, 623, 60).Trim
        _salesOrder.DEL_ADDRESS_5 = ReadCp1252String(_data, 684, 60).Trim
        _salesOrder.DELETED_FLAG = ReadInt16(_data, 1458)
        _salesOrder.DELIVERY_DATE = ReadDate(_data, 1369)
        _salesOrder.DELIVERY_NAME = ReadCp1252String(_data, 379, 60).Trim
        _salesOrder.DISCOUNT_COMMENT1 = ReadCp1252String(_data, 1663, 60).Trim
        _salesOrder.DISCOUNT_COMMENT2 = ReadCp1252String(_data, 1724, 60).Trim
        _salesOrder.DISCOUNT_TYPE = _data(1251)
        _salesOrder.DUE_DATE = ReadDate(_data, 1369)
        ' DUNS_NUMBER is a nine-character text at 1576, just after the SEND_VIA_EMAIL byte at
        ' 1574.
        _salesOrder.DUNS_NUMBER = ReadCp1252String(_data, 1576, 9).Trim
        _salesOrder.EURO_GROSS = New Decimal(ReadDouble(_data, 1422))
        _salesOrder.EURO_RATE = New Decimal(ReadDouble(_data, 1430))
        _salesOrder.EXTERNAL_USAGE = ReadInt32(_data, 1454)
        _salesOrder.FIRST_ITEM = ReadInt32(_data, 1383)
        _salesOrder.FOREIGN_GROSS = New Decimal(ReadDouble(_data, 1438))
        _salesOrder.FOREIGN_RATE = New Decimal(ReadDouble(_data, 1446))
        _salesOrder.INTRASTAT_STATUS = ReadInt16(_data, 2210)
        ' The seven-character text at 787 becomes INVOICE_NUMBER here, as in purchase orders,
        ' while the invoice builder reads it as ORDER_NUMBER.
        _salesOrder.INVOICE_NUMBER = ReadCp1252String(_data, 787, 7).Trim
        _salesOrder.GLOBAL_DEPT_NUMBER = ReadInt16(_data, 1377)
        _salesOrder.ITEMS_NET = New Decimal(ReadDouble(_data, 1253))
        _salesOrder.ITEMS_TAX = New Decimal(ReadDouble(_data, 1261))
        _salesOrder.LAST_NETVALUE_DISCOUNT = New Decimal(ReadDouble(_data, 1538))
        _salesOrder.NAME = ReadCp1252String(_data, 13, 60).Trim
        _salesOrder.NETVALUE_DESCRIPTION = ReadCp1252String(_data, 1602, 60).Trim
        _salesOrder.NETVALUE_DISCOUNT = New Decimal(ReadDouble(_data, 1586))
        _salesOrder.NETVALUE_DISCOUNT_PERCENT = New Decimal(ReadDouble(_data, 1594))
        _salesOrder.NOTES_1 = ReadCp1252String(_data, 948, 60).Trim
        _salesOrder.NOTES_2 = ReadCp1252String(_data, 1009, 60).Trim
        _salesOrder.NOTES_3 = ReadCp1252String(_data, 1070, 60).Trim
        _salesOrder.ORDER_DATE = ReadDate(_data, 1365)
        _salesOrder.ORDER_TYPE = _data(1250)
        _salesOrder.PAYMENT_REF = ReadCp1252String(_data, 1131, 30).Trim
        _salesOrder.PAYMENT_TAX_CODE = ReadInt16(_data, 1526)
        _salesOrder.PAYMENT_TYPE = _data(1252)
        _salesOrder.PRINTED_CODE = _data(2207)
        ' QUOTE_EXPIRY is a date at 1556, with the 16-bit QUOTE_STATUS directly after at 1558.
        _salesOrder.QUOTE_EXPIRY = ReadDate(_data, 1556)
        _salesOrder.QUOTE_STATUS = ReadInt16(_data, 1558)
        ' These OA date reads have no Catch, unlike BuildSalesInvoice, so an unreadable date
        ' propagates to the caller.
        _salesOrder.RECORD_CREATE_DATE = ReadOADate(_data, 2228)
        _salesOrder.RECORD_MODIFY_DATE = ReadOADate(_data, 2236)
        _salesOrder.SEND_VIA_EMAIL = _data(1574)
        _salesOrder.SETTLEMENT_DISC_RATE = New Decimal(ReadDouble(_data, 1269))
        _salesOrder.SETTLEMENT_DUE_DAYS = ReadInt16(_data, 1367)
        _salesOrder.STATUS = _data(2209)
        _salesOrder.TAKEN_BY = ReadCp1252String(_data, 795, 60).Trim
        _salesOrder.UNALLOCATED_NETVALUE_DISCOUNT = New Decimal(ReadDouble(_data, 1530))

        ' grossTotal covers items only: ITEMS_NET 80.00 plus ITEMS_TAX 16.00 gives 96.00; carriage
        ' and net-value discounts are left out.
        _salesOrder.grossTotal = _salesOrder.ITEMS_NET + _salesOrder.ITEMS_TAX

        ' Line items load last so the order passed in already holds every field read above; with
        ' _createBasicRecordOnly True, lineItems stays as the new SalesOrder set it.
        If Not _createBasicRecordOnly Then
            _salesOrder.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(_salesOrder, Nothing)
        End If

        Return _salesOrder

    End Function

End Module
