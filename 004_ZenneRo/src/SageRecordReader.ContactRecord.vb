' Builds an ImportHelpers.ImportRecord from a contact record, validating the account reference
' read from the record before filling the name, address, analysis, stock, job and taken-by texts
' and the record number. An unusable reference throws InvalidRecordException.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildContactRecord(_data As Byte()) As ImportHelpers.ImportRecord

        Dim _record As New ImportHelpers.ImportRecord

        _record.AccountReference = ReadCp1252String(_data, 0, 11).Trim

        ' The reference tested is the record's own first eleven bytes, compared with a
        ' string-table entry of its own rather than the one the account builders use.
        If _record.AccountReference.Contains(Chr(255)) Or _record.AccountReference.Equals(StringTable.GetString(-54102024)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        _record.Name = ReadCp1252String(_data, 97, 8).Trim
        _record.Analysis2 = ReadCp1252String(_data, 949, 60).Trim
        ' Address lines are 60-character fields 61 bytes apart, from 106 to 350, and the analysis
        ' and reference texts continue that stride up to 777.
        _record.Address1 = ReadCp1252String(_data, 106, 60).Trim
        _record.Address2 = ReadCp1252String(_data, 167, 60).Trim
        _record.Address3 = ReadCp1252String(_data, 228, 60).Trim
        _record.Address4 = ReadCp1252String(_data, 289, 60).Trim
        _record.Address5 = ReadCp1252String(_data, 350, 60).Trim
        _record.Analysis1 = ReadCp1252String(_data, 411, 60).Trim
        _record.Analysis3 = ReadCp1252String(_data, 472, 60).Trim
        _record.Analysis4 = ReadCp1252String(_data, 533, 60).Trim
        _record.Analysis5 = ReadCp1252String(_data, 594, 60).Trim
        _record.StockCode = ReadCp1252String(_data, 655, 60).Trim
        _record.JobReference = ReadCp1252String(_data, 716, 60).Trim
        _record.TakenBy = ReadCp1252String(_data, 777, 60).Trim
        ' The record number is a 32-bit value at 1476, passed through SetRecordNumber.
        _record.SetRecordNumber(ReadInt32(_data, 1476))

        Return _record

    End Function

End Module
