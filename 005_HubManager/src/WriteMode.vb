''' <summary>
''' Where RecordFile.AppendRecord and WriteRecord put a record: file and loaded records, file only,
''' or loaded records only.
''' </summary>
Friend Enum WriteMode
    UPDT_INSERT
    UPDT_INSERT_OR_AMMEND
    UPDT_MEMORY_ONLY
End Enum
