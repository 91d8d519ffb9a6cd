' Builds a HeaderData transaction header from one record plus the account reference the caller
' supplies. Amounts, next and previous link numbers, split counters, dates and flags come from
' fixed offsets, and the type byte at offset 0 is mapped to a mnemonic and a name through
' HeaderData.sdoIntegerToType. Outstanding amounts in base and foreign currency are derived from
' the amounts read, and the age in days depends on the clock at the moment of the call.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildHeader(_accountRef As String, _data As Byte()) As HeaderData

        Dim _headerData As New HeaderData

        _headerData.ACCOUNT_REF = _accountRef
        _headerData.AMOUNT_PAID = New Decimal(ReadDouble(_data, 168))
        _headerData.BANK_CODE = ReadCp1252String(_data, 10, 8).Trim
        _headerData.DATE = ReadDate(_data, 148)
        _headerData.DATE_DUE = ReadDate(_data, 241)
        _headerData.DELETED_FLAG = ReadInt16(_data, 236)
        _headerData.DETAILS = ReadCp1252String(_data, 50, 60).Trim
        ' The foreign amounts sit in two groups: net, tax and paid at 176, 184 and 192, and euro
        ' gross, foreign gross and rate at 321, 337 and 345.
        _headerData.EURO_GROSS = New Decimal(ReadDouble(_data, 321))
        _headerData.FIRST_SPLIT = ReadInt32(_data, 204)
        _headerData.FOREIGN_AMOUNT_PAID = New Decimal(ReadDouble(_data, 192))
        _headerData.FOREIGN_GROSS = New Decimal(ReadDouble(_data, 337))
        _headerData.FOREIGN_NET_AMOUNT = New Decimal(ReadDouble(_data, 176))
        _headerData.FOREIGN_RATE = New Decimal(ReadDouble(_data, 345))
        _headerData.FOREIGN_TAX_AMOUNT = New Decimal(ReadDouble(_data, 184))
        _headerData.INV_REF = ReadCp1252String(_data, 19, 30).Trim
        _headerData.ISP_REFERENCE = ReadInt32(_data, 728)
        _headerData.LAST_SPLIT = ReadInt32(_data, 208)
        _headerData.NET_AMOUNT = New Decimal(ReadDouble(_data, 152))
        _headerData.NEXT_ACCOUNT = ReadInt32(_data, 216)
        _headerData.NEXT_BANK = ReadInt32(_data, 224)
        _headerData.NO_OF_SPLIT = ReadInt32(_data, 212)
        _headerData.PAID_FLAG = ReadInt16(_data, 113)
        _headerData.POSTED_DATE = ReadDate(_data, 150)
        _headerData.PREV_ACCOUNT = ReadInt32(_data, 220)
        _headerData.PREV_BANK = ReadInt32(_data, 228)
        ' This OA date read has no Catch, so a failure propagates out of BuildHeader.
        _headerData.RECORD_MODIFY_DATE = ReadOADate(_data, 961)
        _headerData.TAX_AMOUNT = New Decimal(ReadDouble(_data, 160))
        _headerData.UNIQUE_REF = ReadInt32(_data, 200)
        _headerData.username = ReadCp1252String(_data, 115, 32).Trim

        _headerData.typeAsSdoInteger = _data(0)
        Dim _typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(_headerData.typeAsSdoInteger)
        _headerData.type = _typeLabel.type
        _headerData.typeName = _typeLabel.name

        ' Outstanding is net plus tax minus paid: 100.00 + 20.00 - 50.00 leaves 70.00, and an
        ' overpayment gives a negative value.
        _headerData.outstandingAmount = _headerData.NET_AMOUNT + _headerData.TAX_AMOUNT - _headerData.AMOUNT_PAID
        _headerData.outstandingAmountForeign = _headerData.FOREIGN_NET_AMOUNT + _headerData.FOREIGN_TAX_AMOUNT - _headerData.FOREIGN_AMOUNT_PAID

        ' The value changes with DateTime.Now on every build, is negative for a future DATE, and
        ' CInt rounds halves to even.
        _headerData.numberOfDaysOutstanding = CInt((DateTime.Now - _headerData.DATE).TotalDays)

        Return _headerData

    End Function

End Module
