' Members of TransactionFunctions (TransactionFunctions.vb) that other files call and no file holds; the
' bodies whose logic neither the callers nor the files beside them show throw NotSupportedException.

Partial Module TransactionFunctions
    Friend NotInheritable Class Constants
        Friend Shared docTypesThatDoNotUseVatCodes As New List(Of String)
    End Class
    Friend cashTransactionTypes As New List(Of String)
    Friend duplicateReferenceWarningOptions As New List(Of String)
    Friend Function deq(value As String) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function DecodeTaxCode(value As String) As Object
        Throw New NotSupportedException()
    End Function
    Friend Function IdentifyWarnings(connectionMode As ZenneRo.Constants.ConnectionMode, headers As List(Of HeaderData)) As List(Of String)
        Throw New NotSupportedException()
    End Function
    Friend Function ConsolidateHeaders(headers As List(Of HeaderData)) As List(Of HeaderData)
        Throw New NotSupportedException()
    End Function
End Module
