''' <summary>
''' Turns fixed-layout Sage 50 record bytes into the program's invoice, line item, product, ledger
''' account and sales order objects. Each field is read from a fixed byte offset through the
''' Sage50FileLayout readers. Text is trimmed and single-byte codes are taken straight from the
''' array. Invoices and sales orders share most of one header layout and can load their line items
''' once the header is filled. Line items fetch service text when their OFFSET is positive. The
''' product and account readers throw InvalidRecordException on marker keys, and the product reader
''' also unpacks BOM components and five discount tables.
''' </summary>
Friend Module SageRecordParser

    ''' <summary>
    ''' The caller supplies the invoice number rather than reading it from the bytes, and both
    ''' number fields get that same value. data must be long enough to cover the highest offset read
    ''' here, the 8-byte stamp at 1970.
    ''' </summary>
    Friend Function ReadInvoice(ByVal invoiceNumber As Integer, ByVal data As Byte(), includeLineItems As Boolean) As SalesInvoiceFunctions.Invoice

        Dim newInvoice As New SalesInvoiceFunctions.Invoice

        newInvoice.INVOICE_NUMBER = invoiceNumber
        newInvoice.INVOICE_NUMBER_FOR_INVOICES = invoiceNumber
        ' Text fields are decoded as code page 1252 from a fixed offset and length and then
        ' trimmed, so a padded field comes back without its surrounding spaces.
        newInvoice.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
        newInvoice.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim
        newInvoice.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim
        newInvoice.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim
        newInvoice.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim
        newInvoice.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim
        newInvoice.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
        newInvoice.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim
        newInvoice.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
        newInvoice.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
        newInvoice.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
        newInvoice.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)
        newInvoice.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
        newInvoice.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
        newInvoice.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
        newInvoice.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        newInvoice.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
        newInvoice.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim
        newInvoice.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
        newInvoice.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        newInvoice.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim
        ' Code fields such as this one are single raw bytes taken as they are, so they hold values
        ' from 0 to 255.
        newInvoice.CURRENCYID = data(1420)
        newInvoice.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        newInvoice.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
        newInvoice.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
        newInvoice.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim
        newInvoice.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim
        newInvoice.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim
        newInvoice.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim
        newInvoice.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim
        newInvoice.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        newInvoice.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim
        newInvoice.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim
        newInvoice.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim
        newInvoice.DISCOUNT_TYPE = data(1251)
        newInvoice.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
        newInvoice.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
        newInvoice.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        newInvoice.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        newInvoice.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        newInvoice.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
        newInvoice.GDN_NUMBER = Sage50FileLayout.ReadInt32(data, 1939)
        newInvoice.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        ' The document date uses ReadDate, while the record stamps below use ReadOADate, so the
        ' two kinds of date are decoded by different readers.
        newInvoice.INVOICE_DATE = Sage50FileLayout.ReadDate(data, 1365)
        newInvoice.INVOICE_TYPE_CODE = data(1250)
        newInvoice.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        newInvoice.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        newInvoice.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)
        newInvoice.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
        newInvoice.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim
        newInvoice.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)
        newInvoice.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)
        newInvoice.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim
        newInvoice.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim
        newInvoice.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim
        newInvoice.ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim
        newInvoice.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim
        newInvoice.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
        newInvoice.PAYMENT_TYPE = data(1252)
        newInvoice.POSTED_CODE = data(1944)
        newInvoice.PRINTED_CODE = data(1943)
        ' If the stored stamp cannot be converted, the invoice still loads with 30 Dec 1899, the
        ' date that an OLE Automation value of 0 maps to. The modify stamp below is handled the
        ' same way.
        Try
            newInvoice.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 1962)
        Catch
            newInvoice.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            newInvoice.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 1970)
        Catch
            newInvoice.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try
        newInvoice.SEND_VIA_EMAIL = data(1574)
        newInvoice.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        newInvoice.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        newInvoice.STATUS = data(1945)
        newInvoice.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim
        newInvoice.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)

        ' Line items load only when includeLineItems is False. The loader receives the finished
        ' header, so this step must stay after every field above is set.
        If includeLineItems = False Then
            newInvoice.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(newInvoice, Nothing)
        End If

        Return newInvoice

    End Function

    ''' <summary>
    ''' Builds one line item from its record bytes. purchaseOrSales is stored on the item and
    ''' decides whether QTY_INVOICED is read.
    ''' </summary>
    Friend Function ReadLineItem(data As Byte(), purchaseOrSales As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem

        Dim newLineItem As New LineItemFunctions.LineItem

        newLineItem.documentType = purchaseOrSales

        newLineItem.ADD_DISC_RATE = Sage50FileLayout.ReadDouble(data, 348)
        newLineItem.BASE_FULL_NET = Sage50FileLayout.ReadDouble(data, 356)
        newLineItem.BASE_NET = Sage50FileLayout.ReadDouble(data, 364)
        newLineItem.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 556)
        newLineItem.BASE_TAX = Sage50FileLayout.ReadDouble(data, 372)
        newLineItem.COMMENT_1 = Sage50FileLayout.ReadCp1252String(data, 92, 60).Trim
        newLineItem.COMMENT_2 = Sage50FileLayout.ReadCp1252String(data, 153, 60).Trim
        newLineItem.COST_CODE_ID = Sage50FileLayout.ReadInt32(data, 510)
        newLineItem.DELIVERY_DATE = Sage50FileLayout.ReadDate(data, 287)
        newLineItem.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 390)
        newLineItem.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim
        newLineItem.DISCOUNT_AMOUNT = Sage50FileLayout.ReadDouble(data, 279)
        newLineItem.DISCOUNT_RATE = Sage50FileLayout.ReadDouble(data, 271)
        newLineItem.DUE_DATE = Sage50FileLayout.ReadDate(data, 538)
        newLineItem.EXT_ORDER_LINE_REF = Sage50FileLayout.ReadInt32(data, 502)
        newLineItem.EXT_ORDER_REF = Sage50FileLayout.ReadCp1252String(data, 471, 30).Trim
        newLineItem.FULL_NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 324)
        newLineItem.FUND_NUMBER = Sage50FileLayout.ReadInt32(data, 534)
        ' The line records its own invoice number and item number, so a line can be matched to its
        ' header without outside context.
        newLineItem.INVOICE_NUMBER = Sage50FileLayout.ReadInt32(data, 305)
        newLineItem.ITEM_NUMBER = Sage50FileLayout.ReadInt16(data, 309)
        newLineItem.ITEMID = Sage50FileLayout.ReadInt32(data, 540)
        newLineItem.JOB_REFERENCE = Sage50FileLayout.ReadCp1252String(data, 402, 60).Trim
        newLineItem.NET_AMOUNT = Sage50FileLayout.ReadDouble(data, 332)
        newLineItem.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 544)
        newLineItem.NEXT_ITEM = Sage50FileLayout.ReadInt32(data, 398)
        newLineItem.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 380, 8).Trim
        newLineItem.OFFSET = Sage50FileLayout.ReadInt32(data, 312)
        newLineItem.PREV_ITEM = Sage50FileLayout.ReadInt32(data, 394)
        newLineItem.PROJECT_ID = Sage50FileLayout.ReadInt32(data, 506)
        newLineItem.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 231)
        newLineItem.QTY_DELIVERED = Sage50FileLayout.ReadDouble(data, 239)
        newLineItem.QTY_DESPATCH = Sage50FileLayout.ReadDouble(data, 247)
        newLineItem.QTY_INTRASTAT_CONFIRMED = Sage50FileLayout.ReadDouble(data, 289)

        ' QTY_INVOICED is read only for purchase orders. For any other document type it keeps
        ' whatever value the new LineItem starts with.
        If purchaseOrSales = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
            'copying "Quantity credited (unit size)" into newLineItem.QTY_INVOICED
            newLineItem.QTY_INVOICED = Sage50FileLayout.ReadDouble(data, 463)
        End If

        newLineItem.QTY_ORDER = Sage50FileLayout.ReadDouble(data, 223)
        newLineItem.SERVICE_FLAG = data(311)
        newLineItem.SERVICE_ITEM_LINES = Sage50FileLayout.ReadInt32(data, 287)
        ' The stock code is the first 30 bytes of the record.
        newLineItem.STOCK_CODE = Sage50FileLayout.ReadCp1252String(data, 0, 30).Trim
        newLineItem.TAX_AMOUNT = Sage50FileLayout.ReadDouble(data, 340)
        newLineItem.TAX_CODE = Sage50FileLayout.ReadInt16(data, 392)
        newLineItem.TAX_FLAG = data(389)
        newLineItem.TAX_RATE = Sage50FileLayout.ReadDouble(data, 316)
        newLineItem.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 214, 8).Trim
        newLineItem.UNIT_PRICE = Sage50FileLayout.ReadDouble(data, 255)

        ' A positive OFFSET triggers a lookup of service text. Zero or a negative value leaves
        ' serviceItemText unset.
        If newLineItem.OFFSET > 0 Then
            newLineItem.serviceItemText = LineItemFunctions.LineItem.getServiceItemText(newLineItem.OFFSET)
        End If

        ' Gross is net plus tax, rounded to two places. For example, 10.005 + 2.001 = 12.006,
        ' which becomes 12.01.
        newLineItem.grossAmount = Math.Round(newLineItem.NET_AMOUNT + newLineItem.TAX_AMOUNT, 2)

        ' Marks the item as coming from the accounts data.
        newLineItem.existsInAccounts = True

        Return newLineItem

    End Function

    ''' <summary>
    ''' stockCode is the record's key. It is passed in separately and is not read from data.
    ''' </summary>
    Friend Function ReadProductCode(ByVal data As Byte(), ByVal stockCode As String) As ProductFunctions.ProductCode

        Dim newProductCode As New ProductFunctions.ProductCode

        'Make sure the stockcode is valid. Empty key values can mess things up badly.

        newProductCode.STOCK_CODE = stockCode
        ' The check uses Or, so both tests always run. A code that contains Chr(255) anywhere, or
        ' that equals CLDATES, throws InvalidRecordException before any byte of data is read.
        If newProductCode.STOCK_CODE.Contains(Chr(255)) Or newProductCode.STOCK_CODE.Equals("CLDATES") Then
            Throw New InvalidRecordException("Illegal value passed into buildProduct code")
        End If

        newProductCode.ASSEMBLY_LEVEL = Sage50FileLayout.ReadInt16(data, 3875)
        newProductCode.AVERAGE_COST_PRICE = Sage50FileLayout.ReadDouble(data, 5319)
        newProductCode.CUSTOM_1 = Sage50FileLayout.ReadCp1252String(data, 3954, 60).Trim
        newProductCode.CUSTOM_2 = Sage50FileLayout.ReadCp1252String(data, 4015, 60).Trim
        newProductCode.CUSTOM_3 = Sage50FileLayout.ReadCp1252String(data, 4076, 60).Trim
        newProductCode.DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 3871)
        newProductCode.DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 31, 60).Trim
        ' INACTIVE_FLAG is not read from the record, so every product parsed here gets 0.
        newProductCode.INACTIVE_FLAG = 0
        newProductCode.ITEM_TYPE = data(3870)
        newProductCode.LINK_LEVEL = Sage50FileLayout.ReadInt16(data, 3877)
        newProductCode.LAST_PURCHASE_PRICE = Sage50FileLayout.ReadDouble(data, 5319)
        newProductCode.LOCATION = Sage50FileLayout.ReadCp1252String(data, 136, 16).Trim
        newProductCode.NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 101, 8).Trim
        newProductCode.PURCHASE_NOMINAL_CODE = Sage50FileLayout.ReadCp1252String(data, 5231, 8).Trim
        newProductCode.PURCHASE_REF = Sage50FileLayout.ReadCp1252String(data, 110, 8).Trim
        newProductCode.QTY_ALLOCATED = Sage50FileLayout.ReadDouble(data, 5351)
        newProductCode.QTY_IN_STOCK = Sage50FileLayout.ReadDouble(data, 5335)
        newProductCode.QTY_ON_ORDER = Sage50FileLayout.ReadDouble(data, 5343)
        newProductCode.SALES_PRICE = Sage50FileLayout.ReadDouble(data, 1734) 'item has five price levels. starting with LEVEL_A_PRICE. this is the first level
        newProductCode.STOCK_CAT = Sage50FileLayout.ReadInt16(data, 3879)
        newProductCode.SUPPLIER_PART_NUMBER = Sage50FileLayout.ReadCp1252String(data, 119, 16).Trim
        newProductCode.TAX_CODE = Sage50FileLayout.ReadInt16(data, 3873)
        newProductCode.UNIT_OF_SALE = Sage50FileLayout.ReadCp1252String(data, 92, 8).Trim

        'load bom components
        If newProductCode.components Is Nothing Then
            ' The dictionary is created only when the new ProductCode does not already supply one.
            ' Its keys are slot numbers 1 to 50, so a dictionary that already holds those keys
            ' would make Add throw.
            newProductCode.components = New Dictionary(Of Int32, ProductFunctions.BomComponent)
        End If

        ' isBom is reset first, so only components found in this record can set it.
        newProductCode.isBom = False
        ' Reads up to 50 BOM slots in order. Names are 30-character fields placed 31 bytes apart
        ' from offset 153, and quantities are 8-byte doubles from offset 2550. Slot 2, for
        ' example, reads its name at 184 and its quantity at 2558. The first blank name ends the
        ' scan, and any later slots are ignored.
        For i = 1 To 50
            Dim itemNumber As String = Sage50FileLayout.ReadCp1252String(data, 153 + (i - 1) * 31, 30).Trim
            If itemNumber = String.Empty Then Exit For

            ' The Double from the file is narrowed to Decimal for the component quantity.
            Dim quantity As Decimal = Sage50FileLayout.ReadDouble(data, 2550 + (i - 1) * 8)

            newProductCode.components.Add(i, New ProductFunctions.BomComponent(itemNumber, quantity))
            ' isBom becomes True with the first non-blank component, so a product with no
            ' components stays False.
            If newProductCode.isBom = False AndAlso itemNumber <> String.Empty Then newProductCode.isBom = True

        Next

        'load discounts
        For discountTableIndex As Integer = 1 To 5
            ' Tables are named A through E, from Chr(65) to Chr(69).
            Dim tableName As String = Chr(64 + discountTableIndex) 'table name A-E
            newProductCode.addDiscountTable(tableName)
            For breakIndex As Integer = 1 To 10

                ' The 50 breaks are stored as flat runs of doubles, ten per table, with index =
                ' (table - 1) * 10 + break - 1. Table C, break 4 gives index 23, so its quantity
                ' is read at 1750 + 184 = 1934 and its rate at 2150 + 184 = 2334.
                Dim index = (discountTableIndex - 1) * 10 + breakIndex - 1
                Dim breakQty As Double = Sage50FileLayout.ReadDouble(data, 1750 + 8 * index)
                Dim breakRate As Double = Sage50FileLayout.ReadDouble(data, 2150 + 8 * index)

                ' All ten breaks are set on every table, including zero values, because nothing
                ' here skips empty breaks.
                newProductCode.setDiscountBreak(tableName, breakIndex, breakQty, breakRate)

            Next

        Next

        ' The new_ copies start equal to the loaded code and description. fullyLoaded is set only
        ' after every field and table above has been filled.
        newProductCode.new_STOCK_CODE = newProductCode.STOCK_CODE
        newProductCode.new_DESCRIPTION = newProductCode.DESCRIPTION
        newProductCode.fullyLoaded = True

        Return newProductCode

    End Function

    ''' <summary>
    ''' Reads a ledger account into an ImportRecord and rejects marker records in the same way as
    ''' ReadProductCode.
    ''' </summary>
    Friend Function ReadLedgerAccount(ByVal data As Byte()) As ImportHelpers.ImportRecord

        Dim record As New ImportHelpers.ImportRecord

        ' The 11-byte reference at the start is checked before anything else is read. A Chr(255)
        ' in it, or the value CLTOTALS, throws InvalidRecordException.
        record.AccountReference = Sage50FileLayout.ReadCp1252String(data, 0, 11).Trim
        If record.AccountReference.Contains(Chr(255)) Or record.AccountReference.Equals("CLTOTALS") Then
            Throw New InvalidRecordException("Illegal value passed into buildProduct code")
        End If

        record.Name = Sage50FileLayout.ReadCp1252String(data, 97, 8).Trim
        record.Analysis2 = Sage50FileLayout.ReadCp1252String(data, 949, 60).Trim
        record.Address1 = Sage50FileLayout.ReadCp1252String(data, 106, 60).Trim
        record.Address2 = Sage50FileLayout.ReadCp1252String(data, 167, 60).Trim
        record.Address3 = Sage50FileLayout.ReadCp1252String(data, 228, 60).Trim
        record.Address4 = Sage50FileLayout.ReadCp1252String(data, 289, 60).Trim
        record.Address5 = Sage50FileLayout.ReadCp1252String(data, 350, 60).Trim
        record.Analysis1 = Sage50FileLayout.ReadCp1252String(data, 411, 60).Trim
        record.Analysis3 = Sage50FileLayout.ReadCp1252String(data, 472, 60).Trim
        record.Analysis4 = Sage50FileLayout.ReadCp1252String(data, 533, 60).Trim
        record.Analysis5 = Sage50FileLayout.ReadCp1252String(data, 594, 60).Trim
        record.StockCode = Sage50FileLayout.ReadCp1252String(data, 655, 60).Trim
        record.JobReference = Sage50FileLayout.ReadCp1252String(data, 716, 60).Trim
        record.TakenBy = Sage50FileLayout.ReadCp1252String(data, 777, 60).Trim
        ' The record number comes from a 4-byte integer inside the record and is kept through
        ' SetRecordNumber rather than assigned directly.
        record.SetRecordNumber(Sage50FileLayout.ReadInt32(data, 1476))

        Return record

    End Function

    ''' <summary>
    ''' Uses the same header layout as ReadInvoice, and most offsets match it. The order number is
    ''' passed in and the document type is fixed to SALES_ORDER.
    ''' </summary>
    Friend Function ReadSalesOrder(orderNumber As Int32, ByVal data As Byte(), includeLineItems As Boolean) As SalesOrderFunctions.SalesOrder

        Dim newSalesOrder As New SalesOrderFunctions.SalesOrder

        newSalesOrder.documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER

        newSalesOrder.ORDER_NUMBER = orderNumber
        newSalesOrder.ACCOUNT_REF = Sage50FileLayout.ReadCp1252String(data, 4, 8).Trim
        newSalesOrder.ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 74, 60).Trim
        newSalesOrder.ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 135, 60).Trim
        newSalesOrder.ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 196, 60).Trim
        newSalesOrder.ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 257, 60).Trim
        newSalesOrder.ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 318, 60).Trim
        newSalesOrder.AMOUNT_PREPAID = Sage50FileLayout.ReadDouble(data, 1277)
        newSalesOrder.BANK_CODE = Sage50FileLayout.ReadCp1252String(data, 1171, 8).Trim
        newSalesOrder.BASE_AMOUNT_PAID = Sage50FileLayout.ReadDouble(data, 1333)
        newSalesOrder.BASE_CARR_NET = Sage50FileLayout.ReadDouble(data, 1341)
        newSalesOrder.BASE_CARR_TAX = Sage50FileLayout.ReadDouble(data, 1349)
        newSalesOrder.BASE_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1785)
        newSalesOrder.BASE_SETT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1325)
        newSalesOrder.BASE_TOT_NET = Sage50FileLayout.ReadDouble(data, 1309)
        newSalesOrder.BASE_TOT_TAX = Sage50FileLayout.ReadDouble(data, 1317)
        newSalesOrder.CARR_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1373)
        newSalesOrder.CARR_NET = Sage50FileLayout.ReadDouble(data, 1285)
        newSalesOrder.CARR_NOM_CODE = Sage50FileLayout.ReadCp1252String(data, 1162, 8).Trim
        newSalesOrder.CARR_TAX = Sage50FileLayout.ReadDouble(data, 1293)
        newSalesOrder.CARR_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1371)
        newSalesOrder.CONTACT_NAME = Sage50FileLayout.ReadCp1252String(data, 745, 30).Trim
        newSalesOrder.CURRENCYID = data(1420)
        newSalesOrder.CUST_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1301)
        newSalesOrder.CUST_ORDER_NUMBER = Sage50FileLayout.ReadCp1252String(data, 856, 60).Trim
        newSalesOrder.CUST_TEL_NUMBER = Sage50FileLayout.ReadCp1252String(data, 917, 30).Trim
        newSalesOrder.DEL_ADDRESS_1 = Sage50FileLayout.ReadCp1252String(data, 440, 60).Trim
        newSalesOrder.DEL_ADDRESS_2 = Sage50FileLayout.ReadCp1252String(data, 501, 60).Trim
        newSalesOrder.DEL_ADDRESS_3 = Sage50FileLayout.ReadCp1252String(data, 562, 60).Trim
        newSalesOrder.DEL_ADDRESS_4 = Sage50FileLayout.ReadCp1252String(data, 623, 60).Trim
        newSalesOrder.DEL_ADDRESS_5 = Sage50FileLayout.ReadCp1252String(data, 684, 60).Trim
        newSalesOrder.DELETED_FLAG = Sage50FileLayout.ReadInt16(data, 1458)
        newSalesOrder.DELIVERY_NAME = Sage50FileLayout.ReadCp1252String(data, 379, 60).Trim

        newSalesOrder.DISCOUNT_COMMENT1 = Sage50FileLayout.ReadCp1252String(data, 1663, 60).Trim
        newSalesOrder.DISCOUNT_COMMENT2 = Sage50FileLayout.ReadCp1252String(data, 1724, 60).Trim
        newSalesOrder.DISCOUNT_TYPE = data(1251)
        newSalesOrder.EURO_GROSS = Sage50FileLayout.ReadDouble(data, 1422)
        newSalesOrder.EURO_RATE = Sage50FileLayout.ReadDouble(data, 1430)
        newSalesOrder.EXTERNAL_USAGE = Sage50FileLayout.ReadInt32(data, 1454)
        newSalesOrder.FIRST_ITEM = Sage50FileLayout.ReadInt32(data, 1383)
        newSalesOrder.FOREIGN_GROSS = Sage50FileLayout.ReadDouble(data, 1438)
        newSalesOrder.FOREIGN_RATE = Sage50FileLayout.ReadDouble(data, 1446)
        newSalesOrder.INTRASTAT_STATUS = Sage50FileLayout.ReadInt16(data, 1946)
        ' The 7-character text at offset 787, which ReadInvoice stores as ORDER_NUMBER, is stored
        ' here as INVOICE_NUMBER.
        newSalesOrder.INVOICE_NUMBER = Sage50FileLayout.ReadCp1252String(data, 787, 7).Trim
        newSalesOrder.GLOBAL_DEPT_NUMBER = Sage50FileLayout.ReadInt16(data, 1377)
        newSalesOrder.ITEMS_NET = Sage50FileLayout.ReadDouble(data, 1253)
        newSalesOrder.ITEMS_TAX = Sage50FileLayout.ReadDouble(data, 1261)
        newSalesOrder.LAST_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1538)
        newSalesOrder.NAME = Sage50FileLayout.ReadCp1252String(data, 13, 60).Trim
        newSalesOrder.NETVALUE_DESCRIPTION = Sage50FileLayout.ReadCp1252String(data, 1602, 60).Trim
        newSalesOrder.NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1586)
        newSalesOrder.NETVALUE_DISCOUNT_PERCENT = Sage50FileLayout.ReadDouble(data, 1594)
        newSalesOrder.NOTES_1 = Sage50FileLayout.ReadCp1252String(data, 948, 60).Trim
        newSalesOrder.NOTES_2 = Sage50FileLayout.ReadCp1252String(data, 1009, 60).Trim
        newSalesOrder.NOTES_3 = Sage50FileLayout.ReadCp1252String(data, 1070, 60).Trim
        ' The date that ReadInvoice reads as INVOICE_DATE becomes ORDER_DATE here, and the byte at
        ' offset 1250 becomes ORDER_TYPE.
        newSalesOrder.ORDER_DATE = Sage50FileLayout.ReadDate(data, 1365)
        newSalesOrder.ORDER_TYPE = data(1250)
        newSalesOrder.PAYMENT_REF = Sage50FileLayout.ReadCp1252String(data, 1131, 30).Trim
        newSalesOrder.PAYMENT_TAX_CODE = Sage50FileLayout.ReadInt16(data, 1526)
        newSalesOrder.PAYMENT_TYPE = data(1252)
        newSalesOrder.PRINTED_CODE = data(1943)
        newSalesOrder.QUOTE_EXPIRY = Sage50FileLayout.ReadDate(data, 1556)
        newSalesOrder.QUOTE_STATUS = Sage50FileLayout.ReadInt16(data, 1558)
        ' Unlike ReadInvoice, these stamp reads have no fallback date. A conversion failure
        ' therefore reaches the caller, and no order is returned.
        newSalesOrder.RECORD_CREATE_DATE = Sage50FileLayout.ReadOADate(data, 1962)
        newSalesOrder.RECORD_MODIFY_DATE = Sage50FileLayout.ReadOADate(data, 1970)
        newSalesOrder.SEND_VIA_EMAIL = data(1574)
        newSalesOrder.SETTLEMENT_DISC_RATE = Sage50FileLayout.ReadDouble(data, 1269)
        newSalesOrder.SETTLEMENT_DUE_DAYS = Sage50FileLayout.ReadInt16(data, 1367)
        newSalesOrder.STATUS = data(1945)
        newSalesOrder.TAKEN_BY = Sage50FileLayout.ReadCp1252String(data, 795, 60).Trim
        newSalesOrder.UNALLOCATED_NETVALUE_DISCOUNT = Sage50FileLayout.ReadDouble(data, 1530)

        ' grossTotal is the plain sum of item net and item tax, without the two-place rounding
        ' used for line-item gross. CARR_NET and CARR_TAX are not added.
        newSalesOrder.grossTotal = newSalesOrder.ITEMS_NET + newSalesOrder.ITEMS_TAX

        ' As in ReadInvoice, line items load only when includeLineItems is False, and only after
        ' the header is complete.
        If includeLineItems = False Then
            newSalesOrder.lineItems = LineItemFunctions.LineItem.loadLineItemsForLedgerDocument(newSalesOrder, Nothing)
        End If

        Return newSalesOrder

    End Function

End Module
