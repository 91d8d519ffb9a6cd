' Members of Sage50FileLayout (Sage50FileLayout.vb) that other files call and no file holds.

Partial Module Sage50FileLayout
    ''' <summary>
    ''' Field keys of the bank table for GetFieldSize, which gives their offsets in the record.
    ''' </summary>
    Friend NotInheritable Class Sage50BankDataFile
        Friend Shared ReadOnly FIRSTSPLIT As String = StringTable.GetString(-54327490)
        Friend Shared ReadOnly LASTSPLIT As String = StringTable.GetString(-54327520)
        Friend Shared ReadOnly NOOFSPLIT As String = StringTable.GetString(-54327533)
        Friend Shared ReadOnly NOOFTRAN As String = StringTable.GetString(-54327547)
        Friend Shared ReadOnly FOREIGN_BALANCE As String = StringTable.GetString(-54327436)
    End Class
End Module
