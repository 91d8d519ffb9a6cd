' Builds a SplitData transaction split from one record: amounts, dates, nominal code, link numbers
' to neighbouring splits and nominals, and charity and project fields. The type byte at offset 0
' is mapped to a mnemonic and name through HeaderData.sdoIntegerToType, and outstanding amounts in
' base and foreign currency are derived from net, tax and paid.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildSplitData(_sdiRecord As Byte()) As SplitData

        Dim _splitData As New SplitData

        ' Base amounts are doubles at 119 (net), 127 (tax) and 135 (paid); the foreign ones follow
        ' at 143, 151 and 159.
        _splitData.amountPaid = New Decimal(ReadDouble(_sdiRecord, 135))
        _splitData.transactionDate = ReadDate(_sdiRecord, 107)
        _splitData.DELETED_FLAG = ReadInt16(_sdiRecord, 207)
        _splitData.departmentCode = ReadInt16(_sdiRecord, 111)
        _splitData.details = ReadCp1252String(_sdiRecord, 10, 60).Trim
        _splitData.extraRef = ReadCp1252String(_sdiRecord, 212, 30).Trim
        _splitData.FIRST_USAGE = ReadInt32(_sdiRecord, 187)
        _splitData.foreignNetAmount = New Decimal(ReadDouble(_sdiRecord, 143))
        _splitData.foreignTaxAmount = New Decimal(ReadDouble(_sdiRecord, 151))
        _splitData.foreignAmountPaid = New Decimal(ReadDouble(_sdiRecord, 159))
        _splitData.fundNumber = ReadInt32(_sdiRecord, 293)
        _splitData.GIFT_AID = ReadUInt16(_sdiRecord, 317)
        _splitData.HEADER_NUMBER = ReadInt32(_sdiRecord, 175)
        _splitData.netAmount = New Decimal(ReadDouble(_sdiRecord, 119))
        _splitData.LAST_USAGE = ReadInt32(_sdiRecord, 191)
        _splitData.NO_OF_USAGE = ReadInt32(_sdiRecord, 171)
        _splitData.NOMINAL_CODE = ReadCp1252String(_sdiRecord, 1, 8).Trim
        _splitData.NEXT_NOMINAL = ReadInt32(_sdiRecord, 195)
        _splitData.NEXT_SPLIT = ReadInt32(_sdiRecord, 179)
        _splitData.PAID_FLAG = ReadUInt16(_sdiRecord, 104)
        _splitData.POSTED_DATE = ReadDate(_sdiRecord, 109)
        _splitData.PREV_NOMINAL = ReadInt32(_sdiRecord, 199)
        _splitData.PREV_SPLIT = ReadInt32(_sdiRecord, 183)
        _splitData.PROJECT_ID = ReadUInt16(_sdiRecord, 281)
        ' This OA date read has no Catch, so a failure propagates out of BuildSplitData.
        _splitData.RECORD_MODIFY_DATE = ReadOADate(_sdiRecord, 584)
        _splitData.taxAmount = New Decimal(ReadDouble(_sdiRecord, 127))
        _splitData.taxCode = ReadInt16(_sdiRecord, 115)
        _splitData.TRAN_NUMBER = ReadInt32(_sdiRecord, 277)

        _splitData.typeAsSdoInteger = _sdiRecord(0)
        Dim _typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(_splitData.typeAsSdoInteger)
        _splitData.type = _typeLabel.type
        _splitData.typeName = _typeLabel.name

        ' projectId reads four bytes from 281, the offset PROJECT_ID took as a 16-bit unsigned
        ' value; costCodeId follows at 285.
        _splitData.projectId = ReadInt32(_sdiRecord, 281)
        _splitData.costCodeId = ReadInt32(_sdiRecord, 285)

        ' Net plus tax minus paid: 40.00 + 8.00 - 48.00 gives 0.00 for a fully paid split.
        _splitData.outstandingAmount = _splitData.netAmount + _splitData.taxAmount - _splitData.amountPaid
        _splitData.foreignOutstandingAmount = _splitData.foreignNetAmount + _splitData.foreignTaxAmount - _splitData.foreignAmountPaid

        Return _splitData

    End Function

End Module
