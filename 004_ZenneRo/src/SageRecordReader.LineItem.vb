' Builds one document line from a line-item record for the document type the caller names. Most
' fields come from fixed offsets whatever the type, but the negative-line flag and QTY_INVOICED
' are read only for particular types and otherwise keep their initial values. After the reads, the
' line gets service item text looked up by OFFSET, a rounded gross amount, and existsInAccounts
' set to True.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildLineItem(_data As Byte(), _documentType As LedgerDocumentFunctions.SageDocumentType) As LineItemFunctions.LineItem

        Dim _item As New LineItemFunctions.LineItem

        _item.documentType = _documentType
        ' Each New Decimal throws OverflowException on a NaN, infinite or out-of-range double,
        ' which abandons the whole line.
        _item.ADD_DISC_RATE = New Decimal(ReadDouble(_data, 348))
        _item.BASE_FULL_NET = New Decimal(ReadDouble(_data, 356))
        _item.BASE_NET = New Decimal(ReadDouble(_data, 364))
        _item.BASE_NETVALUE_DISCOUNT = New Decimal(ReadDouble(_data, 556))
        _item.BASE_TAX = New Decimal(ReadDouble(_data, 372))
        _item.COMMENT_1 = ReadCp1252String(_data, 92, 60).Trim
        _item.COMMENT_2 = ReadCp1252String(_data, 153, 60).Trim
        _item.COST_CODE_ID = ReadInt32(_data, 510)
        _item.DELIVERY_DATE = ReadDate(_data, 287)
        _item.DEPT_NUMBER = ReadInt16(_data, 390)
        _item.DESCRIPTION = ReadCp1252String(_data, 31, 60).Trim
        _item.DISCOUNT_AMOUNT = New Decimal(ReadDouble(_data, 279))
        _item.DISCOUNT_RATE = New Decimal(ReadDouble(_data, 271))
        _item.DUE_DATE = ReadDate(_data, 538)
        _item.EXT_ORDER_LINE_REF = ReadInt32(_data, 502)
        _item.EXT_ORDER_REF = ReadCp1252String(_data, 471, 30).Trim
        _item.FULL_NET_AMOUNT = New Decimal(ReadDouble(_data, 324))
        _item.FUND_NUMBER = ReadInt32(_data, 534)
        _item.INVOICE_NUMBER = ReadInt32(_data, 305)
        ' The negative-line flag is read only for invoice lines.
        If _documentType = LedgerDocumentFunctions.SageDocumentType.INVOICE Then
            _item.IS_NEGATIVE_LINE = ReadUInt16(_data, 576)
        End If
        _item.ITEM_NUMBER = ReadInt16(_data, 309)
        _item.ITEMID = ReadInt32(_data, 540)
        _item.JOB_REFERENCE = ReadCp1252String(_data, 402, 60).Trim
        _item.NET_AMOUNT = New Decimal(ReadDouble(_data, 332))
        _item.NETVALUE_DISCOUNT = New Decimal(ReadDouble(_data, 544))
        _item.NEXT_ITEM = ReadInt32(_data, 398)
        _item.NOMINAL_CODE = ReadCp1252String(_data, 380, 8).Trim
        _item.OFFSET = ReadInt32(_data, 312)
        _item.PREV_ITEM = ReadInt32(_data, 394)
        _item.PROJECT_ID = ReadInt32(_data, 506)
        _item.QTY_ALLOCATED = New Decimal(ReadDouble(_data, 231))
        _item.QTY_DELIVERED = New Decimal(ReadDouble(_data, 239))
        _item.QTY_DESPATCH = New Decimal(ReadDouble(_data, 247))
        _item.QTY_INTRASTAT_CONFIRMED = New Decimal(ReadDouble(_data, 289))
        If _documentType = LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER Then
            ' QTY_INVOICED is read only for purchase orders; any other document type keeps the
            ' value the new LineItem started with.
            _item.QTY_INVOICED = New Decimal(ReadDouble(_data, 463))
        End If
        _item.QTY_ORDER = New Decimal(ReadDouble(_data, 223))
        _item.SERVICE_FLAG = _data(311)
        _item.SERVICE_ITEM_LINES = ReadInt32(_data, 287)
        _item.STOCK_CODE = ReadCp1252String(_data, 0, 30).Trim
        _item.TAX_AMOUNT = New Decimal(ReadDouble(_data, 340))
        _item.TAX_CODE = ReadInt16(_data, 392)
        _item.TAX_FLAG = _data(389)
        _item.TAX_RATE = New Decimal(ReadDouble(_data, 316))
        _item.UNIT_OF_SALE = ReadCp1252String(_data, 214, 8).Trim
        _item.UNIT_PRICE = New Decimal(ReadDouble(_data, 255))

        ' Only a positive OFFSET triggers LineItem.getServiceItemText; zero or negative leaves
        ' serviceItemText unset.
        If _item.OFFSET > 0 Then
            _item.serviceItemText = LineItemFunctions.LineItem.getServiceItemText(_item.OFFSET)
        End If

        ' Net plus tax, rounded half to even: 10.005 + 0 gives 10.00, while 10.015 + 0 gives
        ' 10.02.
        _item.grossAmount = Math.Round(_item.NET_AMOUNT + _item.TAX_AMOUNT, 2)
        _item.existsInAccounts = True

        Return _item

    End Function

End Module
