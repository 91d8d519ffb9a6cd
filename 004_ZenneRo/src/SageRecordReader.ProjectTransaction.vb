' Builds a project transaction link from one record: audit trail id, stock transaction id, project
' and cost code as 32-bit values at 4 to 16, and the date at 24.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildProjectTransaction(_data As Byte()) As ProjectTransaction

        Dim _projectTransaction As New ProjectTransaction

        _projectTransaction.AuditTrailID = ReadInt32(_data, 4)
        _projectTransaction.StockTranID = ReadInt32(_data, 8)
        _projectTransaction.CostCode = ReadInt32(_data, 16)
        _projectTransaction.transactionDate = ReadDate(_data, 24)
        _projectTransaction.Project = ReadInt32(_data, 12)

        Return _projectTransaction

    End Function

End Module
