' Builds a price list header from one record and the caller's reference, rejecting an unusable
' reference with InvalidRecordException.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildPriceList(_data As Byte(), _reference As String) As PriceList

        Dim _priceList As New PriceList

        _priceList.reference = _reference

        If _priceList.reference.Contains(Chr(255)) Or _priceList.reference.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        _priceList.currency = CInt(_data(71))
        ' True only when byte 72 is exactly 1; any other value, such as 2 or 255, gives False.
        _priceList.hasStaticPrices = (_data(72) = 1)
        _priceList.name = ReadCp1252String(_data, 10, 60).Trim
        _priceList.type = CInt(_data(0))

        Return _priceList

    End Function

End Module
