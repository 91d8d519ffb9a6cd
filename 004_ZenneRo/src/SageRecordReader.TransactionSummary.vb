' Builds a LedgerRecord summary line from one record, reading amounts, dates, text and link
' numbers, and mapping the first byte through HeaderData.sdoIntegerToType to fill Code and Title.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildTransactionSummary(_data As Byte()) As LedgerRecord

        Dim _ledgerRecord As New LedgerRecord

        _ledgerRecord.Amount = New Decimal(ReadDouble(_data, 128))
        _ledgerRecord.PostDate = ReadDate(_data, 126)
        _ledgerRecord.Period = ReadInt16(_data, 180)
        _ledgerRecord.Description = ReadCp1252String(_data, 32, 60).Trim
        _ledgerRecord.Flags = ReadInt32(_data, 176)
        _ledgerRecord.Balance = ReadDouble(_data, 136)
        _ledgerRecord.Department = ReadInt32(_data, 156)
        _ledgerRecord.Project = ReadInt32(_data, 168)
        _ledgerRecord.Category = ReadInt32(_data, 172)
        _ledgerRecord.DueDate = ReadDate(_data, 325)
        _ledgerRecord.CreatedDate = ReadDate(_data, 333)
        _ledgerRecord.Note = ReadCp1252String(_data, 1, 30).Trim
        _ledgerRecord.BlockNumber = ReadInt32(_data, 160)
        _ledgerRecord.LinkNumber = ReadInt32(_data, 164)
        ' The first byte becomes Sequence through CInt, so it ranges 0 to 255, and that same value
        ' selects the type label below.
        _ledgerRecord.Sequence = CInt(_data(0))

        Dim _typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(_ledgerRecord.Sequence())
        _ledgerRecord.Code = _typeLabel.type
        _ledgerRecord.Title = _typeLabel.name

        ' Checksum is the signed 16-bit value at 152 widened to Integer, so it ranges from -32768
        ' to 32767.
        _ledgerRecord.Checksum = CInt(ReadInt16(_data, 152))
        _ledgerRecord.Memo = ReadCp1252String(_data, 93, 32).Trim

        Return _ledgerRecord

    End Function

End Module
