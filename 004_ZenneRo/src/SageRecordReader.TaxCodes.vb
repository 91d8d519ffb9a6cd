' Reads the single account control record, publishes its control account numbers through
' TaxFunctions.ControlData.setControlData, then builds one TaxCode for each of 100 tax rate slots
' and publishes the list through TaxFunctions.TaxCode.setTaxCodes. Control data is published
' before the tax codes, so a failure while reading the slots leaves setControlData called but
' setTaxCodes not. Verbose log entries mark opening, reading and completion.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Sub LoadTaxCodes()

        Dim TaxCodes As New List(Of TaxFunctions.TaxCode)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54102433), 25000, 25, 0)
        Dim ACCsection As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54347828), Sage50FileLayout.Sage50AccountsDtaFile.ACCOUNT, -1, -1)

        ' Anything but exactly one record, including Nothing, logs a warning and throws
        ' AdvantageCommonCode.RecoverableException before anything is published.
        If ACCsection Is Nothing OrElse ACCsection.Count <> 1 Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, StringTable.GetString(-54102337), 25006, 25, 0)
            Throw New AdvantageCommonCode.RecoverableException
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54102382), 25001, 25, 0)

        Dim acrecord As Byte() = ACCsection(0)

        Dim controlTaxCodes As New TaxFunctions.ControlData

        ' The control account numbers are 32-bit values packed every four bytes from 0 to 68,
        ' apart from LAST_GRN at 15408.
        controlTaxCodes.ACCRUALS_NO = ReadInt32(acrecord, 36)
        controlTaxCodes.BADDEBTS_NO = ReadInt32(acrecord, 44)
        controlTaxCodes.CREDITORS_NO = ReadInt32(acrecord, 4)
        controlTaxCodes.DEBTORS_NO = ReadInt32(acrecord, 0)
        controlTaxCodes.DEFBANK_NO = ReadInt32(acrecord, 8)
        controlTaxCodes.DEFFINANCE_NO = ReadInt32(acrecord, 56)
        controlTaxCodes.DEFREVALUE_NO = ReadInt32(acrecord, 60)
        controlTaxCodes.DEFSALES_NO = ReadInt32(acrecord, 32)
        controlTaxCodes.LAST_GRN = ReadInt32(acrecord, 15408)
        controlTaxCodes.MANUALADJUSTMENTS_NO = ReadInt32(acrecord, 68)
        controlTaxCodes.MISPOSTINGS_NO = ReadInt32(acrecord, 48)
        controlTaxCodes.PDISCOUNT_NO = ReadInt32(acrecord, 24)
        controlTaxCodes.PLYEARAC_NO = ReadInt32(acrecord, 28)
        controlTaxCodes.PREPAYMENTS_NO = ReadInt32(acrecord, 40)
        controlTaxCodes.PTAX_NO = ReadInt32(acrecord, 16)
        controlTaxCodes.SDISCOUNT_NO = ReadInt32(acrecord, 20)
        controlTaxCodes.STAX_NO = ReadInt32(acrecord, 12)
        controlTaxCodes.SUSPENSE_NO = ReadInt32(acrecord, 52)
        controlTaxCodes.VATLIABILITY_NO = ReadInt32(acrecord, 64)

        TaxFunctions.ControlData.setControlData(controlTaxCodes)

        Dim TAXcodeSize As Integer = 153

        ' Slot i is 153 bytes: rate double at 92 + i * 153, in-use byte at 100 + i * 153 and
        ' 60-character description at 104 + i * 153, so slot 2 reads its rate at 398, flag at 406
        ' and text from 410.
        For i As Integer = 0 To 99
            Dim taxCodeInUseOffset As Integer = 100 + i * TAXcodeSize
            Dim taxCodeDescriptionOffset As Integer = 104 + i * TAXcodeSize
            Dim taxCodeRateOffset As Integer = 92 + i * TAXcodeSize
            Dim _taxCode As New TaxFunctions.TaxCode

            _taxCode.taxRateNumber = i
            ' Any non-zero byte counts as in use, not only 1.
            _taxCode.IN_USE = (acrecord(taxCodeInUseOffset)) <> 0
            _taxCode.DESCRIPTION = ReadCp1252String(acrecord, taxCodeDescriptionOffset, 60).Trim
            _taxCode.RATE = New Decimal(ReadDouble(acrecord, taxCodeRateOffset))
            TaxCodes.Add(_taxCode)
        Next

        TaxFunctions.TaxCode.setTaxCodes(TaxCodes)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54102285), 25002, 25, 0)

    End Sub

End Module
