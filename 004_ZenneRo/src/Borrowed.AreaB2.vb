

Partial Module PurchaseOrderFunctions
    Partial Class PurchaseOrder
        Friend Overrides Function getRecordNumber() As Integer
            Throw New NotImplementedException()
        End Function
    End Class
End Module

Partial Module ImportHelpers
    Partial Class ImportRecord
        ' The Int32 at offset 1476 of a contact record, set under each of these names by the parsers.
        Private _recordNumber As Integer
        Friend Property RecordId As Integer
            Get
                Return _recordNumber
            End Get
            Set(value As Integer)
                _recordNumber = value
            End Set
        End Property
    End Class
End Module

