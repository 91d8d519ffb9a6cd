Module GoodsNoteFunctions

    ''' <summary>
    ''' One line of a goods-received note, read from the goods-received data file.
    ''' </summary>
    <Serializable()>
    Public Class GoodsReceivedNote
        Inherits SageDataObject

        Public Property ACCOUNT_REF As String
        Public Property GOODS_NO As Integer
        Public Property GRN_NEXT As Integer
        Public Property GRN_PREV As Integer
        Public Property ITEM_NO As Integer
        Public Property ORDER_NO As Integer
        Public Property POP_ITEM_NO As Integer
        Public Property POSTED_DATE As Date
        Public Property QTY_AMOUNT As Decimal
        Public Property QTY_BALANCE As Decimal
        Public Property QTY_ORDERED As Decimal
        Public Property QTY_RECEIVED As Decimal
        Public Property QTY_TO_DELIVER As Decimal
        Public Property RECORD_CREATE_DATE As Date
        Public Property RECORD_MODIFY_DATE As Date
        Public Property REFERENCE As String
        Public Property STOCK_CODE As String
        Public Property STOCK_DESC As String
        Public Property SUPPLIER_GRN As String
        Public Property RecordNumber As Integer
        Friend Property fullyLoaded As Boolean

        Public Overrides Function toCode() As String
            Return CStr(GOODS_NO)
        End Function

        Friend Overrides Function getRecordNumber() As Integer
            Return RecordNumber
        End Function

    End Class

End Module
