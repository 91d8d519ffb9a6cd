' Builds a NominalFunctions.NominalCode from one nominal account record. The caller's key is
' validated first, then the record's own reference, name and type are read with the current
' balances, twelve-month balance, credit and debit columns, five years of prior monthly values and
' a twelve-month budget, all from contiguous blocks of doubles. Accounts whose type is sdoTypeBank
' also get their bank record through BankFunctions.BankCode.findByAccountRef, using the connection
' mode passed in. The new_ fields are copied last from the final values.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function BuildNominalCode(_data As Byte(), _accountRef As String, _pervasiveCollationSequence As ZenneRo.Constants.ConnectionMode) As NominalFunctions.NominalCode

        Dim _nominalCode As New NominalFunctions.NominalCode
        _nominalCode.ACCOUNT_REF = _accountRef

        ' The check uses the caller's _accountRef; ACCOUNT_REF is replaced by the record's first
        ' eight bytes right afterwards, so only the caller's key passes this test.
        If _nominalCode.ACCOUNT_REF.Contains(Chr(255)) Or _nominalCode.ACCOUNT_REF.Equals(StringTable.GetString(-54304482)) Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        _nominalCode.ACCOUNT_REF = ReadCp1252String(_data, 0, 8).Trim
        ' ACCOUNT_TYPE is one raw byte, and it decides below whether the bank lookup runs.
        _nominalCode.ACCOUNT_TYPE = _data(91)
        ' BALANCE at 1039 opens three blocks; BALANCE_BF, the twelve balance months and
        ' BALANCE_FUTURE follow from 1047 to 1151.
        _nominalCode.BALANCE = New Decimal(ReadDouble(_data, 1039))
        _nominalCode.BALANCE_BF = New Decimal(ReadDouble(_data, 1047))
        _nominalCode.BALANCE_MTH1 = New Decimal(ReadDouble(_data, 1055))
        _nominalCode.BALANCE_MTH2 = New Decimal(ReadDouble(_data, 1063))
        _nominalCode.BALANCE_MTH3 = New Decimal(ReadDouble(_data, 1071))
        _nominalCode.BALANCE_MTH4 = New Decimal(ReadDouble(_data, 1079))
        _nominalCode.BALANCE_MTH5 = New Decimal(ReadDouble(_data, 1087))
        _nominalCode.BALANCE_MTH6 = New Decimal(ReadDouble(_data, 1095))
        _nominalCode.BALANCE_MTH7 = New Decimal(ReadDouble(_data, 1103))
        _nominalCode.BALANCE_MTH8 = New Decimal(ReadDouble(_data, 1111))
        _nominalCode.BALANCE_MTH9 = New Decimal(ReadDouble(_data, 1119))
        _nominalCode.BALANCE_MTH10 = New Decimal(ReadDouble(_data, 1127))
        _nominalCode.BALANCE_MTH11 = New Decimal(ReadDouble(_data, 1135))
        _nominalCode.BALANCE_MTH12 = New Decimal(ReadDouble(_data, 1143))
        _nominalCode.BALANCE_FUTURE = New Decimal(ReadDouble(_data, 1151))
        ' Each block is fourteen doubles, 112 bytes: opening value, twelve months, future.
        ' CREDIT_BF at 1159 is 1047 + 112, and DEBIT_BF at 1271 is 1159 + 112.
        _nominalCode.CREDIT_BF = New Decimal(ReadDouble(_data, 1159))
        _nominalCode.CREDIT_MTH1 = New Decimal(ReadDouble(_data, 1167))
        _nominalCode.CREDIT_MTH2 = New Decimal(ReadDouble(_data, 1175))
        _nominalCode.CREDIT_MTH3 = New Decimal(ReadDouble(_data, 1183))
        _nominalCode.CREDIT_MTH4 = New Decimal(ReadDouble(_data, 1191))
        _nominalCode.CREDIT_MTH5 = New Decimal(ReadDouble(_data, 1199))
        _nominalCode.CREDIT_MTH6 = New Decimal(ReadDouble(_data, 1207))
        _nominalCode.CREDIT_MTH7 = New Decimal(ReadDouble(_data, 1215))
        _nominalCode.CREDIT_MTH8 = New Decimal(ReadDouble(_data, 1223))
        _nominalCode.CREDIT_MTH9 = New Decimal(ReadDouble(_data, 1231))
        _nominalCode.CREDIT_MTH10 = New Decimal(ReadDouble(_data, 1239))
        _nominalCode.CREDIT_MTH11 = New Decimal(ReadDouble(_data, 1247))
        _nominalCode.CREDIT_MTH12 = New Decimal(ReadDouble(_data, 1255))
        _nominalCode.CREDIT_FUTURE = New Decimal(ReadDouble(_data, 1263))
        _nominalCode.DEBIT_BF = New Decimal(ReadDouble(_data, 1271))
        ' Debit month n lies at 1279 + (n - 1) * 8, so month 12 is at 1367 and DEBIT_FUTURE
        ' follows at 1375.
        _nominalCode.DEBIT_MTH1 = New Decimal(ReadDouble(_data, 1279))
        _nominalCode.DEBIT_MTH2 = New Decimal(ReadDouble(_data, 1287))
        _nominalCode.DEBIT_MTH3 = New Decimal(ReadDouble(_data, 1295))
        _nominalCode.DEBIT_MTH4 = New Decimal(ReadDouble(_data, 1303))
        _nominalCode.DEBIT_MTH5 = New Decimal(ReadDouble(_data, 1311))
        _nominalCode.DEBIT_MTH6 = New Decimal(ReadDouble(_data, 1319))
        _nominalCode.DEBIT_MTH7 = New Decimal(ReadDouble(_data, 1327))
        _nominalCode.DEBIT_MTH8 = New Decimal(ReadDouble(_data, 1335))
        _nominalCode.DEBIT_MTH9 = New Decimal(ReadDouble(_data, 1343))
        _nominalCode.DEBIT_MTH10 = New Decimal(ReadDouble(_data, 1351))
        _nominalCode.DEBIT_MTH11 = New Decimal(ReadDouble(_data, 1359))
        _nominalCode.DEBIT_MTH12 = New Decimal(ReadDouble(_data, 1367))
        _nominalCode.DEBIT_FUTURE = New Decimal(ReadDouble(_data, 1375))
        ' The split counters come straight after the debit block: NO_OF_SPLIT at 1383, then
        ' FIRST_SPLIT and LAST_SPLIT at 1387 and 1391, read further down.
        _nominalCode.NO_OF_SPLIT = ReadInt32(_data, 1383)
        ' Prior-year values form a 5 by 12 grid of doubles from 93: year y, month m is at 93 + (y
        ' - 1) * 96 + (m - 1) * 8, so PRIOR_YR3_MTH5 is at 93 + 192 + 32 = 317.
        _nominalCode.PRIOR_YR_MTH1 = New Decimal(ReadDouble(_data, 93))
        _nominalCode.PRIOR_YR_MTH2 = New Decimal(ReadDouble(_data, 101))
        _nominalCode.PRIOR_YR_MTH3 = New Decimal(ReadDouble(_data, 109))
        _nominalCode.PRIOR_YR_MTH4 = New Decimal(ReadDouble(_data, 117))
        _nominalCode.PRIOR_YR_MTH5 = New Decimal(ReadDouble(_data, 125))
        _nominalCode.PRIOR_YR_MTH6 = New Decimal(ReadDouble(_data, 133))
        _nominalCode.PRIOR_YR_MTH7 = New Decimal(ReadDouble(_data, 141))
        _nominalCode.PRIOR_YR_MTH8 = New Decimal(ReadDouble(_data, 149))
        _nominalCode.PRIOR_YR_MTH9 = New Decimal(ReadDouble(_data, 157))
        _nominalCode.PRIOR_YR_MTH10 = New Decimal(ReadDouble(_data, 165))
        _nominalCode.PRIOR_YR_MTH11 = New Decimal(ReadDouble(_data, 173))
        _nominalCode.PRIOR_YR_MTH12 = New Decimal(ReadDouble(_data, 181))
        ' Year 2 starts one year of twelve doubles, 96 bytes, later at 189.
        _nominalCode.PRIOR_YR2_MTH1 = New Decimal(ReadDouble(_data, 189))
        _nominalCode.PRIOR_YR2_MTH2 = New Decimal(ReadDouble(_data, 197))
        _nominalCode.PRIOR_YR2_MTH3 = New Decimal(ReadDouble(_data, 205))
        _nominalCode.PRIOR_YR2_MTH4 = New Decimal(ReadDouble(_data, 213))
        _nominalCode.PRIOR_YR2_MTH5 = New Decimal(ReadDouble(_data, 221))
        _nominalCode.PRIOR_YR2_MTH6 = New Decimal(ReadDouble(_data, 229))
        _nominalCode.PRIOR_YR2_MTH7 = New Decimal(ReadDouble(_data, 237))
        _nominalCode.PRIOR_YR2_MTH8 = New Decimal(ReadDouble(_data, 245))
        _nominalCode.PRIOR_YR2_MTH9 = New Decimal(ReadDouble(_data, 253))
        _nominalCode.PRIOR_YR2_MTH10 = New Decimal(ReadDouble(_data, 261))
        _nominalCode.PRIOR_YR2_MTH11 = New Decimal(ReadDouble(_data, 269))
        _nominalCode.PRIOR_YR2_MTH12 = New Decimal(ReadDouble(_data, 277))
        _nominalCode.PRIOR_YR3_MTH1 = New Decimal(ReadDouble(_data, 285))
        _nominalCode.PRIOR_YR3_MTH2 = New Decimal(ReadDouble(_data, 293))
        _nominalCode.PRIOR_YR3_MTH3 = New Decimal(ReadDouble(_data, 301))
        _nominalCode.PRIOR_YR3_MTH4 = New Decimal(ReadDouble(_data, 309))
        _nominalCode.PRIOR_YR3_MTH5 = New Decimal(ReadDouble(_data, 317))
        _nominalCode.PRIOR_YR3_MTH6 = New Decimal(ReadDouble(_data, 325))
        _nominalCode.PRIOR_YR3_MTH7 = New Decimal(ReadDouble(_data, 333))
        _nominalCode.PRIOR_YR3_MTH8 = New Decimal(ReadDouble(_data, 341))
        _nominalCode.PRIOR_YR3_MTH9 = New Decimal(ReadDouble(_data, 349))
        _nominalCode.PRIOR_YR3_MTH10 = New Decimal(ReadDouble(_data, 357))
        _nominalCode.PRIOR_YR3_MTH11 = New Decimal(ReadDouble(_data, 365))
        _nominalCode.PRIOR_YR3_MTH12 = New Decimal(ReadDouble(_data, 373))
        ' Year 4 starts at 93 + 3 * 96 = 381.
        _nominalCode.PRIOR_YR4_MTH1 = New Decimal(ReadDouble(_data, 381))
        _nominalCode.PRIOR_YR4_MTH2 = New Decimal(ReadDouble(_data, 389))
        _nominalCode.PRIOR_YR4_MTH3 = New Decimal(ReadDouble(_data, 397))
        _nominalCode.PRIOR_YR4_MTH4 = New Decimal(ReadDouble(_data, 405))
        _nominalCode.PRIOR_YR4_MTH5 = New Decimal(ReadDouble(_data, 413))
        _nominalCode.PRIOR_YR4_MTH6 = New Decimal(ReadDouble(_data, 421))
        _nominalCode.PRIOR_YR4_MTH7 = New Decimal(ReadDouble(_data, 429))
        _nominalCode.PRIOR_YR4_MTH8 = New Decimal(ReadDouble(_data, 437))
        _nominalCode.PRIOR_YR4_MTH9 = New Decimal(ReadDouble(_data, 445))
        _nominalCode.PRIOR_YR4_MTH10 = New Decimal(ReadDouble(_data, 453))
        _nominalCode.PRIOR_YR4_MTH11 = New Decimal(ReadDouble(_data, 461))
        _nominalCode.PRIOR_YR4_MTH12 = New Decimal(ReadDouble(_data, 469))
        ' Year 5 ends with month 12 at 565, and the budget months continue at the same stride from
        ' 573.
        _nominalCode.PRIOR_YR5_MTH1 = New Decimal(ReadDouble(_data, 477))
        _nominalCode.PRIOR_YR5_MTH2 = New Decimal(ReadDouble(_data, 485))
        _nominalCode.PRIOR_YR5_MTH3 = New Decimal(ReadDouble(_data, 493))
        _nominalCode.PRIOR_YR5_MTH4 = New Decimal(ReadDouble(_data, 501))
        _nominalCode.PRIOR_YR5_MTH5 = New Decimal(ReadDouble(_data, 509))
        _nominalCode.PRIOR_YR5_MTH6 = New Decimal(ReadDouble(_data, 517))
        _nominalCode.PRIOR_YR5_MTH7 = New Decimal(ReadDouble(_data, 525))
        _nominalCode.PRIOR_YR5_MTH8 = New Decimal(ReadDouble(_data, 533))
        _nominalCode.PRIOR_YR5_MTH9 = New Decimal(ReadDouble(_data, 541))
        _nominalCode.PRIOR_YR5_MTH10 = New Decimal(ReadDouble(_data, 549))
        _nominalCode.PRIOR_YR5_MTH11 = New Decimal(ReadDouble(_data, 557))
        _nominalCode.PRIOR_YR5_MTH12 = New Decimal(ReadDouble(_data, 565))
        ' Budget month n is at 573 + (n - 1) * 8, so month 12 is at 661.
        _nominalCode.BUDGET_MTH1 = New Decimal(ReadDouble(_data, 573))
        _nominalCode.BUDGET_MTH2 = New Decimal(ReadDouble(_data, 581))
        _nominalCode.BUDGET_MTH3 = New Decimal(ReadDouble(_data, 589))
        _nominalCode.BUDGET_MTH4 = New Decimal(ReadDouble(_data, 597))
        _nominalCode.BUDGET_MTH5 = New Decimal(ReadDouble(_data, 605))
        _nominalCode.BUDGET_MTH6 = New Decimal(ReadDouble(_data, 613))
        _nominalCode.BUDGET_MTH7 = New Decimal(ReadDouble(_data, 621))
        _nominalCode.BUDGET_MTH8 = New Decimal(ReadDouble(_data, 629))
        _nominalCode.BUDGET_MTH9 = New Decimal(ReadDouble(_data, 637))
        _nominalCode.BUDGET_MTH10 = New Decimal(ReadDouble(_data, 645))
        _nominalCode.BUDGET_MTH11 = New Decimal(ReadDouble(_data, 653))
        _nominalCode.BUDGET_MTH12 = New Decimal(ReadDouble(_data, 661))
        _nominalCode.FIRST_SPLIT = ReadInt32(_data, 1387)
        _nominalCode.LAST_SPLIT = ReadInt32(_data, 1391)
        ' NAME is 60 characters from byte 9, directly after the eight-character reference and one
        ' further byte.
        _nominalCode.NAME = ReadCp1252String(_data, 9, 60).Trim
        ' INACTIVE_FLAG is a raw byte at 779, copied without range checks; new_INACTIVE_FLAG later
        ' mirrors it.
        _nominalCode.INACTIVE_FLAG = _data(779)

        ' Only bank-type accounts trigger findByAccountRef, one extra lookup per such account; it
        ' uses the ACCOUNT_REF read from the record, and the connection mode and True argument are
        ' passed through unchanged.
        If _nominalCode.ACCOUNT_TYPE = NominalFunctions.NominalAccountType.sdoTypeBank Then
            _nominalCode.bankRecord = BankFunctions.BankCode.findByAccountRef(_nominalCode.ACCOUNT_REF, _pervasiveCollationSequence, True)
        End If

        '!!*!!*!!*!!
        'IMPORTANT
        '!!*!!*!!*!!

        '******
        '  Please ensure that next lines and related properties always remain at the bottom of this function
        '******

        _nominalCode.new_ACCOUNT_REF = _nominalCode.ACCOUNT_REF
        ' new_NAME and new_INACTIVE_FLAG, like new_ACCOUNT_REF just before them, copy the final
        ' values; an assignment to ACCOUNT_REF, NAME or INACTIVE_FLAG placed after these lines
        ' would leave the new_ copies differing from the record.
        _nominalCode.new_NAME = _nominalCode.NAME
        _nominalCode.new_INACTIVE_FLAG = _nominalCode.INACTIVE_FLAG

        Return _nominalCode

    End Function

End Module
