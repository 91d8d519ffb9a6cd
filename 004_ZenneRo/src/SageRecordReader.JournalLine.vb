' Builds a SageTransaction journal line from one record, mapping the type byte at offset 4 to a
' mnemonic and name, and deriving Amount as Quantity times Rate.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildJournalLine(_data As Byte()) As SageTransaction

        Dim _transaction As New SageTransaction

        _transaction.Details = ReadCp1252String(_data, 36, 60).Trim
        _transaction.Quantity = New Decimal(ReadDouble(_data, 101))
        _transaction.Rate = New Decimal(ReadDouble(_data, 109))
        _transaction.Reference = ReadCp1252String(_data, 5, 30).Trim
        _transaction.Resource = ReadInt32(_data, 97)
        _transaction.Type = _data(4)

        Dim _typeLabel As TransactionFunctions.TransactionTypeLabel = HeaderData.sdoIntegerToType(_transaction.Type)
        _transaction.TypeMnemonic = _typeLabel.type
        _transaction.typeName = _typeLabel.name

        ' 3 times 12.50 gives 37.50; Decimal multiplication throws OverflowException if the
        ' product leaves the Decimal range.
        _transaction.Amount = _transaction.Quantity * _transaction.Rate

        Return _transaction

    End Function

End Module
