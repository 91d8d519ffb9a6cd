''' <summary>
''' Sales invoices (sales-ledger documents) and the shared list of them.
''' </summary>
Friend Module SalesInvoiceFunctions

    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class Invoice
        Inherits LedgerDocumentFunctions.LedgerDocument

        Private Shared invoices As List(Of Invoice) = Nothing
        Private Shared invoicesLoaded As Boolean = False
        Private Shared ReadOnly invoiceLock As New Object

        Public Sub New()
            documentType = LedgerDocumentFunctions.SageDocumentType.INVOICE
        End Sub

        ''' <summary>The header of a publication invoice from an Ixnorex order line; the pay type goes in ANALYSIS_1.</summary>
        Friend Sub New(line As IxnorexOrderLineTO, payTypeId As String)
            Me.New()
            ACCOUNT_REF = line.financeAccount
            NAME = line.company
            ADDRESS_1 = line.addressOne
            ADDRESS_2 = line.addressTwo
            ADDRESS_3 = line.addressThree
            ADDRESS_4 = line.addressFour
            ADDRESS_5 = line.addressFive
            CUST_ORDER_NUMBER = line.poNumber
            NOTES_1 = CStr(line.urn)
            ANALYSIS_1 = payTypeId
            INVOICE_DATE = line.dateOfInsert
            lineItems = New List(Of LineItemFunctions.LineItem)
        End Sub

        Public Overrides Function toCode() As String
            Return INVOICE_NUMBER
        End Function

        Public Overrides Function Clone() As Object
            Return MemberwiseClone()
        End Function

        Friend Shared Function isInvoiceListLoaded() As Boolean
            Return invoicesLoaded
        End Function

        ''' <summary>Replaces the shared list; a Nothing list leaves it as it is.</summary>
        Friend Shared Sub setInvoices(newInvoices As List(Of Invoice))
            If newInvoices Is Nothing Then Return
            SyncLock invoiceLock
                invoices = newInvoices
                invoicesLoaded = True
            End SyncLock
        End Sub

        Friend Shared Function getInvoices(connectionMode As Constants.ConnectionMode, forceReload As Boolean, firstInvoiceNumber As Integer) As List(Of Invoice)
            SyncLock invoiceLock
                If invoices Is Nothing Then Return New List(Of Invoice)
                Return invoices.Where(Function(i) i.INVOICE_NUMBER_FOR_INVOICES >= firstInvoiceNumber).ToList
            End SyncLock
        End Function

        ''' <summary>The loaded invoice with this number, or Nothing.</summary>
        Friend Shared Function getInvoiceByInvRef(invoiceNumber As Object) As Invoice
            SyncLock invoiceLock
                If invoices Is Nothing Then Return Nothing
                Return invoices.FirstOrDefault(Function(i) CStr(i.INVOICE_NUMBER) = CStr(invoiceNumber) OrElse CStr(i.INVOICE_NUMBER_FOR_INVOICES) = CStr(invoiceNumber))
            End SyncLock
        End Function

        ''' <summary>Deletes the invoice record from the accounts and from the shared list.</summary>
        Friend Sub delete()
            Dim dataObject As Object = SageAccountsSession.GetHandle(False, False).CreateObject("INVOICE")
            dataObject.Fields.Item("INVOICE_NUMBER").Value = INVOICE_NUMBER_FOR_INVOICES
            If Not dataObject.Find(False) OrElse Not dataObject.Remove() Then Throw New AdvantageCommonCode.RecoverableException("Invoice " & INVOICE_NUMBER & " was not deleted.")
            SyncLock invoiceLock
                If invoices IsNot Nothing Then invoices.Remove(Me)
            End SyncLock
        End Sub
    End Class

End Module
