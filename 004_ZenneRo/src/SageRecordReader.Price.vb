' Builds one price entry from a price record plus the reference the caller supplies, rejecting an
' unusable reference with InvalidRecordException. Byte-sized codes such as type, discount type and
' rounding method and direction are widened with CInt, while amounts are converted from doubles to
' Decimal.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildPrice(_data As Byte(), _reference As String) As Price

        Dim _productPrice As New Price

        _productPrice.reference = _reference

        If _productPrice.reference.Contains(Chr(255)) Or _productPrice.reference.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        _productPrice.discountType = CInt(_data(81))
        _productPrice.extRef = ReadCp1252String(_data, 41, 8).Trim
        _productPrice.rounderAdjustment = New Decimal(ReadDouble(_data, 111))
        _productPrice.rounderDirection = CInt(_data(102))
        ' The rounding settings sit together: method byte at 101, direction byte at 102, multiple
        ' at 103 and adjustment at 111.
        _productPrice.rounderMethod = CInt(_data(101))
        _productPrice.rounderMultipleOf = New Decimal(ReadDouble(_data, 103))
        _productPrice.stockCode = ReadCp1252String(_data, 50, 30).Trim
        _productPrice.storedPrice = New Decimal(ReadDouble(_data, 93))
        _productPrice.type = CInt(_data(40))
        _productPrice.value = New Decimal(ReadDouble(_data, 85))

        Return _productPrice

    End Function

End Module
