' Builds a fully loaded ProductCode from one stock record and the stock code the caller supplies.
' After validating the code and reading the scalar fields, it walks up to fifty bill-of-materials
' slots, stopping at the first blank component code, then reads five discount tables of ten price
' and quantity breaks each. Those tables are contiguous doubles: break prices from 1750, break
' quantities from 2150 and component quantities from 2550. The new_ copies and fullyLoaded are set
' last.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildProductCode(_data As Byte(), _stockCode As String) As ProductFunctions.ProductCode

        Dim _product As New ProductFunctions.ProductCode

        _product.STOCK_CODE = _stockCode
        ' The caller's stock code is compared with its own string-table entry; a Chr(255)
        ' character or a match throws InvalidRecordException.
        If _product.STOCK_CODE.Contains(Chr(255)) Or _product.STOCK_CODE.Equals(StringTable.GetString(-54524460)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If
        _product.ASSEMBLY_LEVEL = ReadInt16(_data, 3875)
        _product.AVERAGE_COST_PRICE = New Decimal(ReadDouble(_data, 5648))
        _product.CUSTOM_1 = ReadCp1252String(_data, 4149, 60).Trim
        _product.CUSTOM_2 = ReadCp1252String(_data, 4210, 60).Trim
        _product.CUSTOM_3 = ReadCp1252String(_data, 4271, 60).Trim
        _product.DEPT_NUMBER = ReadInt16(_data, 3871)
        _product.DESCRIPTION = ReadCp1252String(_data, 31, 60).Trim
        _product.INACTIVE_FLAG = _data(5514)
        _product.ITEM_TYPE = _data(3870)
        _product.LINK_LEVEL = ReadInt16(_data, 3877)
        _product.LAST_PURCHASE_PRICE = New Decimal(ReadDouble(_data, 5648))
        _product.LOCATION = ReadCp1252String(_data, 136, 16).Trim
        _product.NOMINAL_CODE = ReadCp1252String(_data, 101, 8).Trim
        _product.PURCHASE_NOMINAL_CODE = ReadCp1252String(_data, 5426, 8).Trim
        _product.PURCHASE_REF = ReadCp1252String(_data, 110, 8).Trim
        _product.QTY_ALLOCATED = ReadDouble(_data, 5680)
        _product.QTY_IN_STOCK = ReadDouble(_data, 5664)
        _product.QTY_ON_ORDER = ReadDouble(_data, 5672)
        _product.SALES_PRICE = ReadDouble(_data, 1734)
        _product.STOCK_CAT = ReadInt16(_data, 3879)
        _product.SUPPLIER_PART_NUMBER = ReadCp1252String(_data, 119, 16).Trim
        _product.TAX_CODE = ReadInt16(_data, 3873)
        _product.UNIT_OF_SALE = ReadCp1252String(_data, 92, 8).Trim

        If _product.components Is Nothing Then
            _product.components = New Dictionary(Of Integer, ProductFunctions.BomComponent)
        End If

        _product.isBom = False

        Dim count As Integer = 1
        Dim itemcode As String
        Dim quantity As Decimal
        Do While count <= 50
            ' Slot n has a 30-character code at 153 + (n - 1) * 31 and a quantity at 2550 + (n -
            ' 1) * 8, so slot 3 reads its code from 215 and quantity from 2566.
            itemcode = ReadCp1252String(_data, 153 + (count - 1) * 31, 30).Trim
            If itemcode = String.Empty Then
                ' A blank code ends the scan, so slots after a gap are never read, and the keys
                ' added are always 1-based and consecutive.
                Exit Do
            End If
            quantity = ReadDouble(_data, 2550 + (count - 1) * 8)
            ' Add throws ArgumentException on a key already present, which can only come from a
            ' components dictionary that was non-empty before this builder ran.
            _product.components.Add(count, New ProductFunctions.BomComponent(itemcode, quantity))
            If Not _product.isBom Then
                If Not itemcode = String.Empty Then
                    _product.isBom = True
                End If
            End If
            count += 1
        Loop
        Dim i As Integer = 1
        Dim j As Integer
        Dim k As Integer
        Do While i <= 5
            Dim range As String
            ' Ranges are labelled Chr(65) to Chr(69), "A" to "E", and each gets its discount table
            ' before its ten breaks are set.
            range = Chr(64 + i)
            _product.addDiscountTable(range)
            j = 1
            Do
                ' k runs from 0 to 49 across all ranges; range C, break 4 gives k = 23, price at
                ' 1750 + 184 = 1934 and quantity at 2150 + 184 = 2334.
                k = (i - 1) * 10 + j - 1
                Dim priceCounter As Double
                priceCounter = ReadDouble(_data, 1750 + 8 * (k))
                Dim quantityCounter As Double
                quantityCounter = ReadDouble(_data, 2150 + 8 * (k))
                _product.setDiscountBreak(range, j, priceCounter, quantityCounter)
                j += 1
            Loop While j <= 10
            i += 1
        Loop

        _product.new_STOCK_CODE = _product.STOCK_CODE
        _product.new_DESCRIPTION = _product.DESCRIPTION
        _product.new_INACTIVE_FLAG = _product.INACTIVE_FLAG
        _product.fullyLoaded = True

        Return _product

    End Function

End Module
