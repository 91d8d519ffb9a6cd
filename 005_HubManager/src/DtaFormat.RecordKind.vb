Partial Friend Module DtaFormat

    ''' <summary>
    ''' Keys of GetRecordKindOffset. PrimaryKey has no entry there yet, so its offset throws.
    ''' </summary>
    Friend Enum RecordKind
        Kind0 = 0
        Kind1 = 1
        Kind2 = 2
        Kind3 = 3
        Kind4 = 4
        Kind5 = 5
        Kind6 = 6
        Kind7 = 7
        Kind8 = 8
        Kind9 = 9
        Kind10 = 10
        Kind47 = 47
        Kind48 = 48
        Kind49 = 49
        Kind56 = 56
        Kind57 = 57
        Kind58 = 58
        Kind59 = 59
        PrimaryKey = -1
    End Enum

End Module
