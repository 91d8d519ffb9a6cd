' Builds a goods received note line from one record, reading order, goods and item numbers,
' quantities, stock details and dates. Dates that fail to read fall back to the OLE Automation
' zero date instead of throwing. The returned REFERENCE is composed from the three numbers read
' here.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildGoodsReceivedNote(_reference As String, _data As Byte(), _addReference As Boolean) As GoodsNoteFunctions.GoodsReceivedNote

        Dim _grn As New GoodsNoteFunctions.GoodsReceivedNote

        _grn.REFERENCE = _reference
        _grn.ACCOUNT_REF = ReadCp1252String(_data, 12, 8).Trim
        _grn.GOODS_NO = ReadInt32(_data, 4)
        _grn.GRN_NEXT = ReadInt32(_data, 178)
        _grn.GRN_PREV = ReadInt32(_data, 182)
        _grn.ITEM_NO = ReadInt32(_data, 8)
        _grn.ORDER_NO = ReadInt32(_data, 0)
        _grn.POP_ITEM_NO = ReadUInt16(_data, 21)

        Try
            _grn.POSTED_DATE = ReadDate(_data, 136)
        Catch
            _grn.POSTED_DATE = New Date(1899, 12, 30)
        End Try
        ' QTY_AMOUNT, QTY_ORDERED, QTY_TO_DELIVER, QTY_RECEIVED and QTY_BALANCE are consecutive
        ' doubles from 138 to 170.
        _grn.QTY_AMOUNT = New Decimal(ReadDouble(_data, 138))
        _grn.QTY_BALANCE = New Decimal(ReadDouble(_data, 170))
        _grn.QTY_ORDERED = New Decimal(ReadDouble(_data, 146))
        _grn.QTY_RECEIVED = New Decimal(ReadDouble(_data, 162))
        _grn.QTY_TO_DELIVER = New Decimal(ReadDouble(_data, 154))
        _grn.STOCK_CODE = ReadCp1252String(_data, 23, 30).Trim
        _grn.STOCK_DESC = ReadCp1252String(_data, 54, 60).Trim
        _grn.SUPPLIER_GRN = ReadCp1252String(_data, 115, 20).Trim
        Try
            _grn.RECORD_CREATE_DATE = ReadOADate(_data, 206)
        Catch
            _grn.RECORD_CREATE_DATE = New Date(1899, 12, 30)
        End Try
        Try
            _grn.RECORD_MODIFY_DATE = ReadOADate(_data, 214)
        Catch
            _grn.RECORD_MODIFY_DATE = New Date(1899, 12, 30)
        End Try


        ' PadLeft pads but never truncates: ORDER_NO 42, GOODS_NO 7 and ITEM_NO 3 give "0000042" &
        ' "00000007" & "00000002"; ITEM_NO 0 would make the last part "000000-1".
        _grn.REFERENCE = CStr(_grn.ORDER_NO).PadLeft(7, "0"c) & CStr(_grn.GOODS_NO).PadLeft(8, "0"c) & CStr(_grn.ITEM_NO - 1).PadLeft(8, "0"c)

        Return _grn

    End Function

End Module
