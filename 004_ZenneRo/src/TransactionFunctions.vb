Module TransactionFunctions

    ''' <summary>
    ''' Transaction types by the number the accounting package stores in the first byte of a header,
    ''' split and ledger record; SplitDetails.getPostingsForTransactionType posts each number.
    ''' </summary>
    Public Enum TransactionTypes
        sdoSI = 1
        sdoSC = 2
        sdoSR = 3
        sdoSA = 4
        sdoSD = 5
        sdoPI = 6
        sdoPC = 7
        sdoPP = 8
        sdoPA = 9
        sdoPD = 10
        sdoBP = 11
        sdoBR = 12
        sdoCP = 13
        sdoCR = 14
        sdoJD = 15
        sdoJC = 16
        sdoVP = 17
        sdoVR = 18
        ' Project cost credits and debits: SplitData matches project-transaction group 19 with
        ' journal credits and group 20 with journal debits.
        sdoCC = 19
        sdoCD = 20
    End Enum


    ''' <summary>
    ''' The short code of a transaction type (SI, BP, ...) and its description.
    ''' </summary>
    Friend NotInheritable Class TransactionTypeLabel
        Friend type As String
        Friend name As String

        Friend Sub New(type As String, name As String)
            Me.type = type
            Me.name = name
        End Sub
    End Class

End Module

''' <summary>
''' Stock movement types, stored as 1 to 10 in a stock transaction's TYPE byte.
''' </summary>
Public Enum SageDataAccessMode
    sdoAI = 1
    sdoAO = 2
    sdoGI = 3
    sdoGO = 4
    sdoMI = 5
    sdoMO = 6
    sdoGR = 7
    sdoDI = 8
    sdoDO = 9
    sdoWO = 10
End Enum
