Module SalesInvoiceFunctions

    ''' <summary>
    ''' Read from the ledger-document data file by the per-version parsers; the shared header
    ''' fields live in LedgerDocument.
    ''' </summary>
    <Serializable()>
    Public Class Invoice
        Inherits LedgerDocumentFunctions.LedgerDocument

        Public Overrides Function toCode() As String
            Return CStr(INVOICE_NUMBER)
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

        Public Overrides Function Clone() As Object
            Dim clonedObject As New Invoice
            clonedObject.cloneSharedProperties(Me)
            Return clonedObject
        End Function

    End Class

End Module
