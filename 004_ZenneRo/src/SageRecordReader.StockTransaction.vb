' Builds a stock transaction from one record and the stock code the caller supplies, which is not
' read from the record. Quantities and prices are doubles converted to Decimal, the type and
' artefact type are single bytes, and neighbouring transactions are given as NEXT_ITEM and
' PREV_ITEM numbers.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildStockTransaction(_stockCode As String, _data As Byte()) As StockUpdateFunctions.StockTransaction

        Dim _stockTransaction As New StockUpdateFunctions.StockTransaction

        _stockTransaction.ARTEFACT_TYPE = _data(250)
        _stockTransaction.COST_PRICE = New Decimal(ReadDouble(_data, 131))
        _stockTransaction.DATE = ReadDate(_data, 165)
        _stockTransaction.DETAILS = ReadCp1252String(_data, 31, 60).Trim
        _stockTransaction.DISCOUNT_COST_PRICE = New Decimal(ReadDouble(_data, 139))
        _stockTransaction.GDN_NUMBER = ReadInt32(_data, 251)
        _stockTransaction.GRN_NUMBER = ReadInt32(_data, 255)
        _stockTransaction.ISP_REFERENCE = ReadInt32(_data, 246)
        _stockTransaction.NEXT_ITEM = ReadInt32(_data, 167)
        _stockTransaction.PREV_ITEM = ReadInt32(_data, 171)
        _stockTransaction.QTY_USED = New Decimal(ReadDouble(_data, 155))
        ' QUANTITY, COST_PRICE, DISCOUNT_COST_PRICE, SALES_PRICE and QTY_USED are consecutive
        ' doubles from 123 to 155.
        _stockTransaction.QUANTITY = New Decimal(ReadDouble(_data, 123))
        _stockTransaction.REFERENCE = ReadCp1252String(_data, 92, 30).Trim
        _stockTransaction.SALES_PRICE = New Decimal(ReadDouble(_data, 147))
        _stockTransaction.STOCK_CODE = _stockCode
        _stockTransaction.TYPE = _data(163)
        _stockTransaction.costCodeId = ReadInt32(_data, 240)
        _stockTransaction.projectId = ReadInt32(_data, 236)

        Return _stockTransaction

    End Function

End Module
