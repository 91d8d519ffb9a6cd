''' <summary>
''' Sales orders (sales-ledger documents) and the shared list of them.
''' </summary>
Friend Module SalesOrderFunctions

    <Serializable>
    <System.Reflection.Obfuscation(ApplyToMembers:=True, Exclude:=True, Feature:="renaming", StripAfterObfuscation:=False)>
    Public Class SalesOrder
        Inherits LedgerDocumentFunctions.LedgerDocument

        Private Shared salesOrders As List(Of SalesOrder) = Nothing
        Private Shared salesOrdersLoaded As Boolean = False
        Private Shared ReadOnly salesOrderLock As New Object

        Public Sub New()
            documentType = LedgerDocumentFunctions.SageDocumentType.SALES_ORDER
        End Sub

        ''' <summary>The header of a sales order for an account from an Ixnorex order line; the line's URN goes in NOTES_1.</summary>
        Friend Sub New(line As IxnorexOrderLineTO, accountRef As String)
            Me.New()
            ACCOUNT_REF = accountRef
            NAME = line.company
            ADDRESS_1 = line.addressOne
            ADDRESS_2 = line.addressTwo
            ADDRESS_3 = line.addressThree
            ADDRESS_4 = line.addressFour
            ADDRESS_5 = line.addressFive
            CUST_ORDER_NUMBER = line.poNumber
            NOTES_1 = CStr(line.urn)
            ORDER_DATE = line.dateOfInsert
            lineItems = New List(Of LineItemFunctions.LineItem)
        End Sub

        Public Overrides Function toCode() As String
            Return ORDER_NUMBER
        End Function

        Public Overrides Function Clone() As Object
            Return MemberwiseClone()
        End Function

        Friend Shared Function isSalesOrderDataLoaded() As Boolean
            Return salesOrdersLoaded
        End Function

        ''' <summary>Replaces the shared list; a Nothing list leaves it as it is.</summary>
        Friend Shared Sub setSalesOrders(newSalesOrders As List(Of SalesOrder), fullyLoaded As Boolean)
            If newSalesOrders Is Nothing Then Return
            SyncLock salesOrderLock
                salesOrders = newSalesOrders
                salesOrdersLoaded = True
            End SyncLock
        End Sub

        Friend Shared Function getSalesOrders(connectionMode As Constants.ConnectionMode, forceReload As Boolean, loadingMode As Constants.LoadingMode) As List(Of SalesOrder)
            SyncLock salesOrderLock
                Return If(salesOrders, New List(Of SalesOrder))
            End SyncLock
        End Function

        ''' <summary>The loaded sales order with this number, or Nothing.</summary>
        Friend Shared Function getSalesOrderByOrderNumber(orderNumber As Object) As SalesOrder
            SyncLock salesOrderLock
                If salesOrders Is Nothing Then Return Nothing
                Return salesOrders.FirstOrDefault(Function(o) CStr(o.ORDER_NUMBER) = CStr(orderNumber))
            End SyncLock
        End Function

        ''' <summary>The loaded sales order whose first note is the text, or Nothing.</summary>
        Friend Shared Function findByNotes1(notes1 As String) As SalesOrder
            SyncLock salesOrderLock
                If salesOrders Is Nothing Then Return Nothing
                Return salesOrders.FirstOrDefault(Function(o) o.NOTES_1 = notes1)
            End SyncLock
        End Function
    End Class

End Module
