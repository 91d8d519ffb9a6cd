' Returns the first 30 characters of a record as trimmed text.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function ParseTrimmedText(_data As Byte()) As String

        Return ReadCp1252String(_data, 0, 30).Trim

    End Function

End Module
