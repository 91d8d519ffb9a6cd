' Members of PurchaseOrderFunctions (PurchaseOrderFunctions.LedgerRecords.vb) that other files call and no file holds.

Partial Module PurchaseOrderFunctions
    Public Class PurchaseOrderEmail
        Public Property po As PurchaseOrder
        Public Property emailType As PurchaseOrderEmailType
    End Class
End Module

Partial Module PurchaseOrderFunctions
    Partial Class PurchaseOrder
        Friend Enum PurchaseOrderStatuses
            AwaitingAuthorisation
        End Enum
    End Class

End Module

Partial Module PurchaseOrderFunctions
    Partial Class PurchaseOrder
        ''' <summary>
        ''' Up to 999 orders from the given index record on: the index gives each order's number and
        ''' its record in the data file.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            Return LoadBatch(nextRecordNumberToLoad, INDEX_FILE_NAME, INDEX_FILE_TYPE, DATA_FILE_NAME, DATA_FILE_TYPE,
                             AddressOf getOrderNumberFromIndex, AddressOf extractPurchaseOrderRecordNumberFromIndex, Nothing, AddressOf getPurchaseOrderFromDtaRecord)
        End Function
    End Class
End Module
