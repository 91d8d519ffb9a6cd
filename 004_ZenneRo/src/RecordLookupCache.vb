' The record lookup that RecordExceptions.EmptyPlaceholder names: no file of the first commit holds it,
' and only its callers' member names are known; the lookups throw NotSupportedException.

''' <summary>Record lookups by table and key, and the accounting session's close.</summary>
Friend NotInheritable Class RecordLookupCache
    Friend Function FindRecord(tableName As String, key As String) As Object
        Throw New NotSupportedException()
    End Function
    Friend Sub Reset()
    End Sub
    Friend Sub CloseAccountingSoftware()
        Throw New NotSupportedException()
    End Sub
End Class

Partial Module RecordExceptions
    Friend ReadOnly EmptyPlaceholder As New RecordLookupCache
End Module
