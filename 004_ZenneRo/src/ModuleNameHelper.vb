''' <summary>
''' Maps module kinds to display text fetched from StringTable by numeric id, and maps licensing
''' operation ids to module kinds. Chaining ToModuleKind into GetModuleDisplayName gives every
''' operation other than purchase order processing the SYSTEM display text.
''' </summary>
Module ModuleNameHelper

    ''' <summary>
    ''' Member order sets the underlying values 0 through 14, so inserting a member mid-list shifts
    ''' the value of every member after it.
    ''' </summary>
    Friend Enum ModuleKind

        PURCHASE_ORDER_PROCESSING
        CUSTOMER_PROCESSING
        CRM_ACCOUNTS_PRODUCTS_INTEGRATION
        PROJECT_COSTING
        BULK_INVOICING
        SYSTEM
        PI_INTEGRATION
        DRALANIX_INTEGRATION
        DB_SYNC_SALES_LEDGER
        BULLHORN_INTEGRATION
        CREDIT_LIMIT_BREACH_NOTIFICATIONS
        ''' <summary>
        ''' Has no Case in GetModuleDisplayName, so it falls to Case Else and shows the SYSTEM text.
        ''' </summary>
        TRANSACTION_IMPORTER
        WELLATIA_DAYBOOK_IMPORTER
        BOM_STOCK_QUANTITY_ADJUSTER
        DATA_CACHE

    End Enum

    Friend Function GetModuleDisplayName(c As ModuleKind) As String

        Select Case c
            Case ModuleKind.PURCHASE_ORDER_PROCESSING : Return StringTable.GetString(-54024999)
            Case ModuleKind.CUSTOMER_PROCESSING : Return StringTable.GetString(-54025005)
            Case ModuleKind.CRM_ACCOUNTS_PRODUCTS_INTEGRATION : Return StringTable.GetString(-54025024)
            Case ModuleKind.PROJECT_COSTING : Return StringTable.GetString(-54025410)
            Case ModuleKind.BULK_INVOICING : Return StringTable.GetString(-54025425)
            Case ModuleKind.SYSTEM : Return StringTable.GetString(-54025443)
            Case ModuleKind.PI_INTEGRATION : Return StringTable.GetString(-54025464)
            Case ModuleKind.DRALANIX_INTEGRATION : Return StringTable.GetString(-54025465)
            Case ModuleKind.DB_SYNC_SALES_LEDGER : Return StringTable.GetString(-54025356)
            Case ModuleKind.BULLHORN_INTEGRATION : Return StringTable.GetString(-54025374)
            Case ModuleKind.CREDIT_LIMIT_BREACH_NOTIFICATIONS : Return StringTable.GetString(-54025389)
            Case ModuleKind.WELLATIA_DAYBOOK_IMPORTER : Return StringTable.GetString(-54025408)
            Case ModuleKind.BOM_STOCK_QUANTITY_ADJUSTER : Return StringTable.GetString(-54025281)
            Case ModuleKind.DATA_CACHE : Return StringTable.GetString(-54025302)
            ' Any value without its own case, including an integer cast outside the enum, reads
            ' the same string id as SYSTEM.
            Case Else : Return StringTable.GetString(-54025443)
        End Select

    End Function

    ''' <summary>
    ''' Only PurchaseOrderProcessing maps to a specific kind, and every other OperationId becomes
    ''' SYSTEM.
    ''' </summary>
    Friend Function ToModuleKind(c As AdvantageCommonCode.Licencing.OperationId) As ModuleKind
        Select Case c
            Case AdvantageCommonCode.Licencing.OperationId.PurchaseOrderProcessing
                Return ModuleKind.PURCHASE_ORDER_PROCESSING
            Case Else
                Return ModuleKind.SYSTEM
        End Select
    End Function

End Module
