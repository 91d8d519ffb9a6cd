''' <summary>
''' The cache tables the data cache writer treats apart, and the statements it runs on the
''' unified-access mirror's nominal tables. Positional values go in the order the writer adds them.
''' </summary>
Friend Module GeneralFunctions
    Friend ReadOnly CoaTable As String = StringTable.GetString(-54276960)
    ''' <summary>
    ''' The splits, from which the nominal movements are worked out.
    ''' </summary>
    Friend ReadOnly NominalTable As String = StringTable.GetString(-54385020)
    Friend ReadOnly TranHeaderTable As String = StringTable.GetString(-54384908)
    Friend ReadOnly AddressesTable As String = StringTable.GetString(-54338325)

    Friend Const DeleteSplitsByTranNumberAndNominalCode As String = "DELETE FROM pi_nsplits WHERE TRAN_NUMBER = ? AND DB_VERSION = ?"
    Friend Const InsertIntoPiNnextNominalCalcs As String = "INSERT INTO pi_nnext_nominal_calcs (NOMINAL_CODE, MONTH, YEAR, FIN_YEAR, MTD_NMV, YTD_NMV, YTD_1_NMV, YTD_2_NMV, DB_VERSION, YEAR1_NMV, FYTD1_NMV, MTD_1_NMV, YTD1_MTD1_NMV) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
    Friend Const DeleteFromPiNnominals As String = "DELETE FROM pi_nnominals"
    Friend Const DeleteFromPiNnominalHistory As String = "DELETE FROM pi_nnominal_history"
    Friend Const DeleteFromPiNnextNominalCalcs As String = "DELETE FROM pi_nnext_nominal_calcs"
    ''' <summary>
    ''' Starts the movements again from the opening balances held with the nominal codes.
    ''' </summary>
    Friend Const InsertSingleRecordIntoPiNnextNominalCalcs As String = "INSERT INTO pi_nnext_nominal_calcs (NOMINAL_CODE, MONTH, YEAR, FIN_YEAR, MTD_NMV, YTD_NMV, YTD_1_NMV, YTD_2_NMV, DB_VERSION, YEAR1_NMV, FYTD1_NMV, MTD_1_NMV, YTD1_MTD1_NMV) SELECT NOMINAL_CODE, 0, 0, 0, 0, BALANCE, 0, 0, DB_VERSION, BALANCE, 0, 0, 0 FROM pi_nominal_codes"
    ''' <summary>
    ''' Marks the nominal codes as changed so the mirror's readers pick them up again.
    ''' </summary>
    Friend Const UpdatedDaoKeys As String = "UPDATE pi_nominal_codes SET DAO_KEY_UPDATED = 1"
End Module
