' Members of GoodsNoteFunctions (GoodsNoteFunctions.vb) that other files call and no file holds.
' GoodsReceivedNote.deleteRecordByRecordNumber still throws NotSupportedException: no line of the
' first commit deletes a record through the accounting session, and none names the engine object
' that holds the goods-received notes, so there is nothing to write it from.

Partial Module GoodsNoteFunctions
    Partial Class GoodsReceivedNote
        Friend Shared Sub deleteRecordByRecordNumber(recordNumber As Integer)
            Throw New NotSupportedException()
        End Sub
    End Class
End Module
