''' <summary>
''' A transaction header (audit trail header) of 004, read from the header data file; its splits
''' are 004's own SplitData.
''' </summary>
<Serializable()>
Public Class HeaderData
    Inherits SageDataObject

    Public Property ACCOUNT_REF As String
    Public Property AMOUNT_PAID As Decimal
    Public Property BANK_CODE As String
    Public Property [DATE] As Date
    Public Property DATE_DUE As Date
    Public Property DELETED_FLAG As Short
    Public Property DETAILS As String
    Public Property EURO_GROSS As Decimal
    Public Property FIRST_SPLIT As Integer
    Public Property FOREIGN_AMOUNT_PAID As Decimal
    Public Property FOREIGN_GROSS As Decimal
    Public Property FOREIGN_NET_AMOUNT As Decimal
    Public Property FOREIGN_RATE As Decimal
    Public Property FOREIGN_TAX_AMOUNT As Decimal
    Public Property INV_REF As String
    Public Property ISP_REFERENCE As String
    Public Property LAST_SPLIT As Integer
    Public Property NET_AMOUNT As Decimal
    Public Property NEXT_ACCOUNT As Integer
    Public Property NEXT_BANK As Integer
    Public Property NO_OF_SPLIT As Integer
    Public Property PAID_FLAG As Short
    Public Property POSTED_DATE As Date
    Public Property PREV_ACCOUNT As Integer
    Public Property PREV_BANK As Integer
    Public Property RECORD_MODIFY_DATE As Date
    Public Property TAX_AMOUNT As Decimal
    Public Property UNIQUE_REF As Integer
    Public Property numberOfDaysOutstanding As Integer
    Public Property outstandingAmount As Decimal
    Public Property outstandingAmountForeign As Decimal
    Public Property type As String
    Public Property typeAsSdoInteger As Integer
    Public Property typeName As String
    Public Property username As String
    Public Property RecordNumber As Integer
    Friend Property fullyLoaded As Boolean

    Private Shared ReadOnly typeNames As New Dictionary(Of TransactionFunctions.TransactionTypes, String) From {
        {TransactionFunctions.TransactionTypes.sdoSI, "Sales Invoice"}, {TransactionFunctions.TransactionTypes.sdoSC, "Sales Credit"},
        {TransactionFunctions.TransactionTypes.sdoSR, "Sales Receipt"}, {TransactionFunctions.TransactionTypes.sdoSA, "Sales Receipt on Account"},
        {TransactionFunctions.TransactionTypes.sdoSD, "Sales Discount"}, {TransactionFunctions.TransactionTypes.sdoPI, "Purchase Invoice"},
        {TransactionFunctions.TransactionTypes.sdoPC, "Purchase Credit"}, {TransactionFunctions.TransactionTypes.sdoPP, "Purchase Payment"},
        {TransactionFunctions.TransactionTypes.sdoPA, "Purchase Payment on Account"}, {TransactionFunctions.TransactionTypes.sdoPD, "Purchase Discount"},
        {TransactionFunctions.TransactionTypes.sdoBP, "Bank Payment"}, {TransactionFunctions.TransactionTypes.sdoBR, "Bank Receipt"},
        {TransactionFunctions.TransactionTypes.sdoCP, "Cash Payment"}, {TransactionFunctions.TransactionTypes.sdoCR, "Cash Receipt"},
        {TransactionFunctions.TransactionTypes.sdoJD, "Journal Debit"}, {TransactionFunctions.TransactionTypes.sdoJC, "Journal Credit"},
        {TransactionFunctions.TransactionTypes.sdoVP, "Credit Card Payment"}, {TransactionFunctions.TransactionTypes.sdoVR, "Credit Card Receipt"}}

    ''' <summary>
    ''' The short code (the TransactionTypes name without "sdo") and description of a stored type
    ''' number; a number with no type gives empty texts.
    ''' </summary>
    Friend Shared Function sdoIntegerToType(typeAsSdoInteger As Integer) As TransactionFunctions.TransactionTypeLabel
        Dim transactionType As TransactionFunctions.TransactionTypes = CType(typeAsSdoInteger, TransactionFunctions.TransactionTypes)
        If Not typeNames.ContainsKey(transactionType) Then
            Return New TransactionFunctions.TransactionTypeLabel(String.Empty, String.Empty)
        End If
        Return New TransactionFunctions.TransactionTypeLabel(transactionType.ToString().Substring(3), typeNames(transactionType))
    End Function

    Public Overrides Function toCode() As String
        Return CStr(UNIQUE_REF)
    End Function

    Friend Overrides Function getRecordNumber() As Integer
        Return RecordNumber
    End Function

End Class
