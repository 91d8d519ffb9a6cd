' Members of Sage50FileLayout (Sage50FileLayout.vb) that other files call and no file holds.

Partial Module Sage50FileLayout
    Friend Enum Sage50BankDataFile
        FIRSTSPLIT
        LASTSPLIT
        NOOFSPLIT
        NOOFTRAN
        FOREIGN_BALANCE
    End Enum
End Module
