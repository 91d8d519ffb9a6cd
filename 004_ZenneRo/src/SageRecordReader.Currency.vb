' Builds a currency from one record: name, three-character code and symbol, and an exchange rate
' converted from double to Decimal, which throws OverflowException on NaN, infinite or
' out-of-range values.
Imports Sage50FileLayout

Partial Module SageRecordReader


    Friend Function BuildCurrency(_data As Byte()) As CurrencyFunctions.Currency

        Return New CurrencyFunctions.Currency With {.CODE = ReadCp1252String(_data, 31, 3).Trim,
                                                    .EXCHANGE_RATE = New Decimal(ReadDouble(_data, 39)),
                                                    .NAME = ReadCp1252String(_data, 0, 30).Trim,
                                                    .SYMBOL = ReadCp1252String(_data, 35, 3).Trim}

    End Function

End Module
