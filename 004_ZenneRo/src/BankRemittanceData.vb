''' <summary>
''' One line of a bank remittance, read from the remittance data file.
''' </summary>
<Serializable()>
Public Class BankRemittanceData
    Inherits SageDataObject

    Public Property ACCOUNT_REF As String
    Public Property ADDRESS_1 As String
    Public Property ADDRESS_2 As String
    Public Property ADDRESS_3 As String
    Public Property ADDRESS_4 As String
    Public Property ADDRESS_5 As String
    Public Property BANK As String
    Public Property CHEQUE_NO As String
    Public Property [DATE] As Date
    Public Property DETAILS As String
    Public Property FAX As String
    Public Property FOREIGN_RATE As Decimal
    Public Property GROSS_AMOUNT As Decimal
    Public Property INDEX As String
    Public Property INV_REF As String
    Public Property LASTLINE_FLAG As Short
    Public Property NAME As String
    Public Property NET_AMOUNT As Decimal
    Public Property PAYMENT_AMOUNT As Decimal
    Public Property PAYMENT_DATE As Date
    Public Property PAYMENT_FLAG As Short
    Public Property PAYMENT_NO As Integer
    Public Property PRINTED_FLAG As Short
    Public Property TAX_CODE As String
    Public Property TELEPHONE As String
    Public Property TRAN_TYPE As String
    Public Property URN As String
    Public Property VAT_AMOUNT As Decimal
    Public Property RecordNumber As Integer
    Friend Property fullyLoaded As Boolean

    Public Overrides Function toCode() As String
        Return CStr(URN)
    End Function

    Friend Overrides Function getRecordNumber() As Integer
        Return RecordNumber
    End Function

End Class
