''' <summary>
''' Declares contracts for sources that hand out cursors over untyped items and for refreshable
''' components, plus enums choosing a document kind and a cache update mode.
''' </summary>
Friend Interface IItemSource
    Function GetCursor() As IItemCursor

End Interface

Friend Interface IRefreshable
    Sub Refresh()

End Interface

Friend Interface IItemCursor
    Function MoveNext() As Boolean

    Function Current() As Object

    Sub Reset()

End Interface

Friend Enum DocumentToCreate
    PrimaryCustomerInvoice

    SecondaryCustomerInvoice

    PurchaseOrder

End Enum

<System.Serializable(), System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True, Feature:="renaming", StripAfterObfuscation:=False)> Public Enum DataCacheUpdateType
    ''' <summary>
    ''' Numbering starts at 1, so an unset value of this enum is 0, which matches no named member.
    ''' </summary>
    UPDATE = 1
    FULL_LOAD = 2

End Enum
