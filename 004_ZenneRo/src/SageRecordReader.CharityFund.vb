' Builds a charity fund from one record, taking the fund id from the caller and rejecting -1 with
' InvalidRecordException before any bytes are read.
Imports Sage50FileLayout

Partial Module SageRecordReader


    Friend Function BuildCharityFund(_data As Byte(), _fundId As Integer) As CharityFundFunctions.CharityFund

        Dim cf As New CharityFundFunctions.CharityFund With {.FUNDID = _fundId}

        If cf.FUNDID = -1 Then
            Throw New InvalidRecordException(StringTable.GetString(-54333386))
        End If

        cf.FUNDTYPE = ReadInt32(_data, 4)
        cf.DESCRIPTION = ReadCp1252String(_data, 8, 63).Trim

        cf.CONTACT = ReadCp1252String(_data, 72, 30).Trim
        cf.HELDBY = ReadCp1252String(_data, 103, 62).Trim
        cf.NOMINAL = ReadCp1252String(_data, 166, 8).Trim
        ' BALANCE and OPENING_BALANCE are adjacent doubles at 175 and 183.
        cf.BALANCE = New Decimal(ReadDouble(_data, 175))
        cf.OPENING_BALANCE = New Decimal(ReadDouble(_data, 183))

        Return cf

    End Function

End Module
