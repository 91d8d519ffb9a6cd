' The record lookup that RecordExceptions.EmptyPlaceholder names: no file of the first commit holds it,
' and only its callers' member names are known; the lookups throw NotSupportedException, and the close
' is refused as recoverable, as its caller expects a failed close to be.

''' <summary>Record lookups by table and key, and the accounting session's close.</summary>
Friend NotInheritable Class RecordLookupCache
    Friend Function FindRecord(tableName As String, key As String) As Object
        Throw New NotSupportedException()
    End Function
    Friend Sub Reset()
    End Sub
    Friend Sub CloseAccountingSoftware()
        Throw New AdvantageCommonCode.RecoverableException("The accounting program to close is not named in this code.")
    End Sub
End Class

Partial Module RecordExceptions
    Friend ReadOnly EmptyPlaceholder As New RecordLookupCache
End Module
