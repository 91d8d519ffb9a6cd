''' <summary>
''' Where RecordFile.AppendRecord and WriteRecord put a record: file and loaded records, or file
''' only.
''' </summary>
Friend Enum WriteMode
    UPDT_INSERT
    UPDT_INSERT_OR_AMMEND
End Enum
