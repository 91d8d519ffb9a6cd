' Members of GoodsNoteFunctions (GoodsNoteFunctions.vb) that other files call and no file holds; the
' bodies whose logic neither the callers nor the files beside them show throw NotSupportedException.

Partial Module GoodsNoteFunctions
    Partial Class GoodsReceivedNote
        Friend Shared Sub deleteRecordByRecordNumber(recordNumber As Integer)
            Throw New NotSupportedException()
        End Sub
    End Class
End Module
