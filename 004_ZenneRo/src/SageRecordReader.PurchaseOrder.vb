' Builds a purchase order from one order record and the order number the caller supplies, using
' the same offsets as the sales order and invoice builders for addresses, totals, carriage and
' status bytes. It derives grossTotal from item net and tax and, unless the caller asks for a
' basic record, loads the line items by passing the filled-in order to
' LineItem.loadLineItemsForLedgerDocument. The record dates are read without a fallback, so a
' failing date read aborts the build.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildPurchaseOrder(_orderNumber As Integer, _data As Byte(), _createBasicRecordOnly As Boolean) As PurchaseOrderFunctions.PurchaseOrder

        Dim _purchaseOrder As New PurchaseOrderFunctions.PurchaseOrder

        ' documentType is assigned rather than read, before the line item load at the end receives
        ' this same object.
        _purchaseOrder.documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER
        _purchaseOrder.ORDER_NUMBER = _orderNumber
        _purchaseOrder.ACCOUNT_REF = ReadCp1252String(_data, 4, 8).Trim
        ' Address and delivery address lines are 60-character fields at a 61-byte stride, from 74
        ' and from 440.
        _purchaseOrder.ADDRESS_1 = ReadCp1252String(_data, 74, 60).Trim
        _purchaseOrder.ADDRESS_2 = ReadCp1252String(_data, 135, 60).Trim
        _purchaseOrder.ADDRESS_3 = ReadCp1252String(_data, 196, 60).Trim
        _purchaseOrder.ADDRESS_4 = ReadCp1252String(_data, 257, 60).Trim
        _purchaseOrder.ADDRESS_5 = ReadCp1252String(_data, 318, 60).Trim
        ' The money fields form a run of eight-byte doubles from ITEMS_NET at 1253 to
        ' BASE_CARR_TAX at 1349; each New Decimal throws OverflowException on NaN, infinite or
        ' out-of-range values.
        _purchaseOrder.AMOUNT_PREPAID = New Decimal(ReadDouble(_data, 1277))
        _purchaseOrder.ANALYSIS_1 = ReadCp1252String(_data, 1943, 30).Trim
        _purchaseOrder.ANALYSIS_2 = ReadCp1252String(_data, 1974, 30).Trim
        _purchaseOrder.ANALYSIS_3 = ReadCp1252String(_data, 2005, 30).Trim
        _purchaseOrder.BASE_AMOUNT_PAID = New Decimal(ReadDouble(_data, 1333))
        _purchaseOrder.BASE_CARR_NET = New Decimal(ReadDouble(_data, 1341))
        _purchaseOrder.BASE_CARR_TAX = New Decimal(ReadDouble(_data, 1349))
        _purchaseOrder.BASE_SETT_DISC_RATE = New Decimal(ReadDouble(_data, 1325))
        _purchaseOrder.BASE_TOT_NET = New Decimal(ReadDouble(_data, 1309))
        _purchaseOrder.BASE_TOT_TAX = New Decimal(ReadDouble(_data, 1317))
        _purchaseOrder.CARR_DEPT_NUMBER = ReadInt16(_data, 1373)
        _purchaseOrder.CARR_NET = New Decimal(ReadDouble(_data, 1285))
        _purchaseOrder.CARR_NOM_CODE = ReadCp1252String(_data, 1162, 8).Trim
        _purchaseOrder.CARR_TAX = New Decimal(ReadDouble(_data, 1293))
        _purchaseOrder.CARR_TAX_CODE = ReadInt16(_data, 1371)
        _purchaseOrder.CONSIGNMENT_REF = ReadCp1252String(_data, 1387, 30)
        _purchaseOrder.CONTACT_NAME = ReadCp1252String(_data, 745, 30).Trim
        _purchaseOrder.COST_CODE_ID = ReadInt32(_data, 1552)
        _purchaseOrder.COURIER = ReadInt16(_data, 1418)
        _purchaseOrder.CURRENCYID = _data(1420)
        _purchaseOrder.DEL_ADDRESS_1 = ReadCp1252String(_data, 440, 60).Trim
        _purchaseOrder.DEL_ADDRESS_2 = ReadCp1252String(_data, 501, 60).Trim
        _purchaseOrder.DEL_ADDRESS_3 = ReadCp1252String(_data, 562, 60).Trim
        _purchaseOrder.DEL_ADDRESS_4 = ReadCp1252String(_data, 623, 60).Trim
        _purchaseOrder.DEL_ADDRESS_5 = ReadCp1252String(_data, 684, 60).Trim
        _purchaseOrder.DELIVERY_DATE = ReadDate(_data, 1369)
        _purchaseOrder.DELETED_FLAG = ReadInt16(_data, 1458)
        _purchaseOrder.DELIVERY_NAME = ReadCp1252String(_data, 379, 60).Trim
        _purchaseOrder.DISCOUNT_TYPE = _data(1251)
        _purchaseOrder.DUE_DATE = ReadDate(_data, 1369)
        _purchaseOrder.EURO_GROSS = New Decimal(ReadDouble(_data, 1422))
        _purchaseOrder.EURO_RATE = New Decimal(ReadDouble(_data, 1430))
        _purchaseOrder.EXTERNAL_USAGE = ReadInt32(_data, 1454)
        _purchaseOrder.FIRST_ITEM = ReadInt32(_data, 1383)
        _purchaseOrder.FOREIGN_GROSS = New Decimal(ReadDouble(_data, 1438))
        _purchaseOrder.FOREIGN_RATE = New Decimal(ReadDouble(_data, 1446))
        _purchaseOrder.GLOBAL_DEPT_NUMBER = ReadInt16(_data, 1377)
        _purchaseOrder.INTRASTAT_STATUS = ReadInt16(_data, 2210)
        ' Bytes from 787 hold a seven-character text that sales orders also read as INVOICE_NUMBER
        ' and invoices read as ORDER_NUMBER.
        _purchaseOrder.INVOICE_NUMBER = ReadCp1252String(_data, 787, 7).Trim
        _purchaseOrder.ITEMS_NET = New Decimal(ReadDouble(_data, 1253))
        _purchaseOrder.ITEMS_TAX = New Decimal(ReadDouble(_data, 1261))
        _purchaseOrder.NAME = ReadCp1252String(_data, 13, 60).Trim
        _purchaseOrder.NOTES_1 = ReadCp1252String(_data, 948, 60).Trim
        _purchaseOrder.NOTES_2 = ReadCp1252String(_data, 1009, 60).Trim
        _purchaseOrder.NOTES_3 = ReadCp1252String(_data, 1070, 60).Trim
        _purchaseOrder.ORDER_DATE = ReadDate(_data, 1365)
        _purchaseOrder.ORDER_TYPE = _data(1250)
        _purchaseOrder.PAYMENT_REF = ReadCp1252String(_data, 1131, 30).Trim
        _purchaseOrder.PAYMENT_TYPE = _data(1252)
        _purchaseOrder.POSTED_CODE = _data(2208)
        _purchaseOrder.PRINTED_CODE = _data(2207)
        _purchaseOrder.PROJECT_ID = ReadInt32(_data, 1548)
        ' Unlike BuildSalesInvoice, these OA date reads have no Catch, so a failure propagates to
        ' the caller.
        _purchaseOrder.RECORD_CREATE_DATE = ReadOADate(_data, 2228)
        _purchaseOrder.RECORD_MODIFY_DATE = ReadOADate(_data, 2236)
        _purchaseOrder.SETTLEMENT_DISC_RATE = New Decimal(ReadDouble(_data, 1269))
        _purchaseOrder.SETTLEMENT_DUE_DAYS = ReadInt16(_data, 1367)
        _purchaseOrder.STATUS = _data(2209)
        _purchaseOrder.SUPP_DISC_RATE = New Decimal(ReadDouble(_data, 1301))
        _purchaseOrder.SUPP_ORDER_NUMBER = ReadCp1252String(_data, 856, 60).Trim
        _purchaseOrder.SUPP_TEL_NUMBER = ReadCp1252String(_data, 917, 30).Trim
        _purchaseOrder.TAKEN_BY = ReadCp1252String(_data, 795, 60).Trim

        ' grossTotal covers items only: ITEMS_NET 250.00 and ITEMS_TAX 50.00 give 300.00, whatever
        ' CARR_NET and CARR_TAX hold.
        _purchaseOrder.grossTotal = _purchaseOrder.ITEMS_NET + _purchaseOrder.ITEMS_TAX

        ' With _createBasicRecordOnly True, lineItems stays as the new PurchaseOrder set it;
        ' otherwise loading runs last so the order passed in already carries every field read
        ' above.
        If Not _createBasicRecordOnly Then
            _purchaseOrder.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(_purchaseOrder, Nothing)
        End If

        Return _purchaseOrder

    End Function

End Module
