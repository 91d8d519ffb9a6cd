' Builds a budget entry for a nominal reference the caller supplies, keeping the stored signed
' amounts and deriving their absolute values rounded to two decimals.
Imports Sage50FileLayout

Partial Module SageRecordReader


    Friend Function BuildFinancialBudget(_data As Byte(), _nominalRefn As String) As FinancialBudgetFunctions.FinancialBudget


        Dim _budgetEntry As New FinancialBudgetFunctions.FinancialBudget()

        _budgetEntry.PersistedActual = New Decimal(ReadDouble(_data, 25))
        _budgetEntry.PersistedBudget = New Decimal(ReadDouble(_data, 15))
        _budgetEntry.DepartmentID = ReadInt32(_data, 9)
        _budgetEntry.NomCategory = _data(41)
        _budgetEntry.NominalRefn = _nominalRefn
        _budgetEntry.Period = ReadInt16(_data, 23)
        _budgetEntry.Year = ReadInt16(_data, 13)
        ' Math.Round on Decimal rounds halves to even, so a stored -1234.565 gives Actual 1234.56,
        ' while PersistedActual keeps the sign.
        _budgetEntry.Actual = Math.Abs(_budgetEntry.PersistedActual)
        _budgetEntry.Budget = Math.Abs(_budgetEntry.PersistedBudget)
        _budgetEntry.Actual = Math.Round(_budgetEntry.Actual, 2)
        _budgetEntry.Budget = Math.Round(_budgetEntry.Budget, 2)

        Return _budgetEntry

    End Function

End Module
