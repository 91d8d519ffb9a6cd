' Builds a sales invoice from one invoice record and the invoice number the caller supplies,
' storing that number in both INVOICE_NUMBER and INVOICE_NUMBER_FOR_INVOICES. The layout matches
' the order builders for addresses, totals, carriage and status, plus net-value discount fields
' and a payment due date. Create and modify dates fall back to the OLE Automation zero date when
' they cannot be read. Line items are loaded last unless the caller asks for a basic record.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildSalesInvoice(_invoiceNumber As Integer, _data As Byte(), _createBasicRecordOnly As Boolean) As SalesInvoiceFunctions.Invoice

        Dim _invoice As New SalesInvoiceFunctions.Invoice

        _invoice.INVOICE_NUMBER = _invoiceNumber
        _invoice.INVOICE_NUMBER_FOR_INVOICES = _invoiceNumber
        _invoice.ACCOUNT_REF = ReadCp1252String(_data, 4, 8).Trim
        ' Invoice and delivery addresses are 60-character fields 61 bytes apart, from 74 and from
        ' 440.
        _invoice.ADDRESS_1 = ReadCp1252String(_data, 74, 60).Trim
        _invoice.ADDRESS_2 = ReadCp1252String(_data, 135, 60).Trim
        _invoice.ADDRESS_3 = ReadCp1252String(_data, 196, 60).Trim
        _invoice.ADDRESS_4 = ReadCp1252String(_data, 257, 60).Trim
        _invoice.ADDRESS_5 = ReadCp1252String(_data, 318, 60).Trim
        _invoice.AMOUNT_PREPAID = New Decimal(ReadDouble(_data, 1277))
        _invoice.ANALYSIS_1 = ReadCp1252String(_data, 1943, 30).Trim
        _invoice.ANALYSIS_2 = ReadCp1252String(_data, 1974, 30).Trim
        _invoice.ANALYSIS_3 = ReadCp1252String(_data, 2005, 30).Trim
        _invoice.BANK_CODE = ReadCp1252String(_data, 1171, 8).Trim
        ' The base-currency amounts follow the document totals in one run of doubles: BASE_TOT_NET
        ' 1309, BASE_TOT_TAX 1317, BASE_SETT_DISC_RATE 1325, BASE_AMOUNT_PAID 1333, BASE_CARR_NET
        ' 1341, BASE_CARR_TAX 1349.
        _invoice.BASE_AMOUNT_PAID = New Decimal(ReadDouble(_data, 1333))
        _invoice.BASE_CARR_NET = New Decimal(ReadDouble(_data, 1341))
        _invoice.BASE_CARR_TAX = New Decimal(ReadDouble(_data, 1349))
        ' BASE_NETVALUE_DISCOUNT lies apart from that run at 1785, after the two 60-character
        ' discount comments at 1663 and 1724.
        _invoice.BASE_NETVALUE_DISCOUNT = New Decimal(ReadDouble(_data, 1785))
        _invoice.BASE_SETT_DISC_RATE = New Decimal(ReadDouble(_data, 1325))
        _invoice.BASE_TOT_NET = New Decimal(ReadDouble(_data, 1309))
        _invoice.BASE_TOT_TAX = New Decimal(ReadDouble(_data, 1317))
        _invoice.CARR_DEPT_NUMBER = ReadInt16(_data, 1373)
        _invoice.CARR_NET = New Decimal(ReadDouble(_data, 1285))
        _invoice.CARR_NOM_CODE = ReadCp1252String(_data, 1162, 8).Trim
        _invoice.CARR_TAX = New Decimal(ReadDouble(_data, 1293))
        _invoice.CARR_TAX_CODE = ReadInt16(_data, 1371)
        _invoice.CONTACT_NAME = ReadCp1252String(_data, 745, 30).Trim
        _invoice.CURRENCYID = _data(1420)
        _invoice.CUST_DISC_RATE = New Decimal(ReadDouble(_data, 1301))
        _invoice.CUST_ORDER_NUMBER = ReadCp1252String(_data, 856, 60).Trim
        _invoice.CUST_TEL_NUMBER = ReadCp1252String(_data, 917, 30).Trim
        _invoice.DEL_ADDRESS_1 = ReadCp1252String(_data, 440, 60).Trim
        _invoice.DEL_ADDRESS_2 = ReadCp1252String(_data, 501, 60).Trim
        _invoice.DEL_ADDRESS_3 = ReadCp1252String(_data, 562, 60).Trim
        _invoice.DEL_ADDRESS_4 = ReadCp1252String(_data, 623, 60).Trim
        _invoice.DEL_ADDRESS_5 = ReadCp1252String(_data, 684, 60).Trim
        _invoice.DELETED_FLAG = ReadInt16(_data, 1458)
        _invoice.DELIVERY_NAME = ReadCp1252String(_data, 379, 60).Trim
        _invoice.DISCOUNT_COMMENT1 = ReadCp1252String(_data, 1663, 60).Trim
        _invoice.DISCOUNT_COMMENT2 = ReadCp1252String(_data, 1724, 60).Trim
        _invoice.DISCOUNT_TYPE = _data(1251)
        _invoice.EURO_GROSS = New Decimal(ReadDouble(_data, 1422))
        _invoice.EURO_RATE = New Decimal(ReadDouble(_data, 1430))
        _invoice.EXTERNAL_USAGE = ReadInt32(_data, 1454)
        _invoice.FIRST_ITEM = ReadInt32(_data, 1383)
        _invoice.FOREIGN_GROSS = New Decimal(ReadDouble(_data, 1438))
        _invoice.FOREIGN_RATE = New Decimal(ReadDouble(_data, 1446))
        _invoice.GDN_NUMBER = ReadInt32(_data, 1939)
        _invoice.GLOBAL_DEPT_NUMBER = ReadInt16(_data, 1377)
        _invoice.INVOICE_DATE = ReadDate(_data, 1365)
        _invoice.INTRASTAT_STATUS = ReadInt16(_data, 2210)
        ' INVOICE_TYPE_CODE is the byte at 1250 that the order builders read as ORDER_TYPE.
        _invoice.INVOICE_TYPE_CODE = _data(1250)
        _invoice.ITEMS_NET = New Decimal(ReadDouble(_data, 1253))
        _invoice.ITEMS_TAX = New Decimal(ReadDouble(_data, 1261))
        ' The net-value discount fields are doubles at 1530 (unallocated), 1538 (last), 1586
        ' (amount) and 1594 (percent), with the description text at 1602.
        _invoice.LAST_NETVALUE_DISCOUNT = New Decimal(ReadDouble(_data, 1538))
        _invoice.NAME = ReadCp1252String(_data, 13, 60).Trim
        _invoice.NETVALUE_DESCRIPTION = ReadCp1252String(_data, 1602, 60).Trim
        _invoice.NETVALUE_DISCOUNT = New Decimal(ReadDouble(_data, 1586))
        _invoice.NETVALUE_DISCOUNT_PERCENT = New Decimal(ReadDouble(_data, 1594))
        _invoice.NOTES_1 = ReadCp1252String(_data, 948, 60).Trim
        _invoice.NOTES_2 = ReadCp1252String(_data, 1009, 60).Trim
        _invoice.NOTES_3 = ReadCp1252String(_data, 1070, 60).Trim
        ' Here the seven-character text at 787 is the order number, while the order builders store
        ' it as INVOICE_NUMBER.
        _invoice.ORDER_NUMBER = ReadCp1252String(_data, 787, 7).Trim
        _invoice.PAYMENT_DUE_DATE = ReadDate(_data, 2036)
        _invoice.PAYMENT_REF = ReadCp1252String(_data, 1131, 30).Trim
        _invoice.PAYMENT_TAX_CODE = ReadInt16(_data, 1526)
        _invoice.PAYMENT_TYPE = _data(1252)
        _invoice.POSTED_CODE = _data(2208)
        _invoice.PRINTED_CODE = _data(2207)
        Try
            ' An untyped Catch turns any failed read into the OLE Automation zero date, so a
            ' damaged timestamp never blocks the invoice.
            _invoice.RECORD_CREATE_DATE = ReadOADate(_data, 2228)
        Catch
            _invoice.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            _invoice.RECORD_MODIFY_DATE = ReadOADate(_data, 2236)
        Catch
            _invoice.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try
        _invoice.SEND_VIA_EMAIL = _data(1574)
        _invoice.SETTLEMENT_DISC_RATE = New Decimal(ReadDouble(_data, 1269))
        _invoice.SETTLEMENT_DUE_DAYS = ReadInt16(_data, 1367)
        _invoice.STATUS = _data(2209)
        _invoice.TAKEN_BY = ReadCp1252String(_data, 795, 60).Trim
        _invoice.UNALLOCATED_NETVALUE_DISCOUNT = New Decimal(ReadDouble(_data, 1530))

        ' Passing the invoice itself gives the loader every field read above; a basic record
        ' leaves lineItems as the new Invoice set it, and no grossTotal is derived in this
        ' builder.
        If Not _createBasicRecordOnly Then
            _invoice.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(_invoice, Nothing)
        End If

        Return _invoice

    End Function

End Module
