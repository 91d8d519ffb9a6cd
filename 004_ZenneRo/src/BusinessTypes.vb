' Enumerations and small types that the business modules use and that no file declares.

Partial Module TaxFunctions
    Partial Public Class ControlData
        ''' <summary>The control accounts of ControlData, one per *_NO field.</summary>
        Public Enum ControlAccount
            DEBTORS
            CREDITORS
            BANK
            SALES
            SALES_TAX
            PURCHASE_TAX
            VAT_LIABILITY
            SALES_DISCOUNT
            PURCHASE_DISCOUNT
            ACCRUALS
            ACCRUAL_AC
            PREPAYMENT
            BAD_DEBTS
            FINANCE
            MANUAL_ADJ
            MISPOSTING
            REVALUE
            SUSPENSE
        End Enum
    End Class
End Module

Partial Public Class SplitDetails
    ''' <summary>Which amount of a split a posting carries.</summary>
    Friend Enum sPostingAmountType
        NET_AMOUNT
        TAX_AMOUNT
        NET_AND_TAX_AMOUNT
    End Enum
End Class

Partial Module LineItemFunctions
    Friend Enum ImportType
        goodsImport
        nominalTemplateImport
        transactionImport
    End Enum
End Module

Partial Module LedgerDocumentFunctions
    Friend Enum DocumentStatus
        Order
    End Enum
End Module

Partial Friend Module DocumentFileSync
    Friend Enum SearchMode
        Strict
        Lenient
    End Enum

    Friend Enum StepKind
        Direct
        Indexed
    End Enum
End Module

Partial Module PurchaseOrderFunctions
    ''' <summary>Which field a purchase-order update matches the stored order on.</summary>
    Friend Enum OrderMatchField
        ORDER_NUMBER
    End Enum
End Module

Partial Module ProductFunctions
    ''' <summary>One renamed value: the stock code before and after.</summary>
    Friend NotInheritable Class ColumnUpdate
        Private _originalValue As String
        Private _newValue As String
        Friend Sub New(originalValue As String, newValue As String)
            _originalValue = originalValue
            _newValue = newValue
        End Sub
        Friend Function originalValue() As String
            Return _originalValue
        End Function
        Friend Function newValue() As String
            Return _newValue
        End Function
    End Class
End Module

Partial Module ReportHeadings
    ''' <summary>Options of the department rows: omitColumnHeaderRow leaves out the column header row,
    ''' columnLayout picks the columns (0 fixed items, else transactions).</summary>
    Friend NotInheritable Class ReportOptions
        Private _omitColumnHeaderRow As Boolean
        Private _columnLayout As Integer
        Friend Function omitColumnHeaderRow() As Boolean
            Return _omitColumnHeaderRow
        End Function
        Friend Function columnLayout() As Integer
            Return _columnLayout
        End Function
    End Class
End Module

Partial Module TaxFunctions
    ''' <summary>A financial year and the period (0 to 11) within it.</summary>
    Friend NotInheritable Class ReservedTaxFields
        Friend Property glYear As Integer
        Friend Property periodNumber As Integer
    End Class
End Module
