' Members of Constants (Constants.vb) that other files call and no file holds.

Partial Module Constants
    Friend NotInheritable Class SettingsKeys
        Friend Const disableDirectFileAccess As String = "disableDirectFileAccess"
    End Class
    Friend NotInheritable Class Sage50
        Friend NotInheritable Class SettingsKeys
            ' Company 0's accounts data folder: the key RecordFile.GetDataDirectory reads, with no suffix.
            Friend Shared ReadOnly advDataFolder As String = StringTable.GetString(-54343222)
        End Class
    End Class
    Friend NotInheritable Class DataFileNames
        Friend Const Departments As String = "DEPARTM"
    End Class
    Friend Const customLineItemStockCode As String = "customLineItemStockCode"
    Friend Const purchaseOrderNotFoundPrefix As String = "purchaseOrderNotFoundPrefix"
    Friend Const notFoundSuffix As String = "notFoundSuffix"
End Module
