''' <summary>
''' Property names shared by the transaction headers (invoices, sales and purchase orders).
''' </summary>
Friend Module TranHeaderCommonProperties
    ''' <summary>
    ''' Net plus tax of the items, stored beside the record in place of the two amounts.
    ''' </summary>
    Friend Const ITEMS_TOTAL As String = "ITEMS_TOTAL"
End Module
