' Loads the company setup record and publishes it through
' SetupDataFunctions.SetupData.setSetupData at the end. It opens the setup records with
' RecordFile.OpenRecords, uses only the first record, and reads company details, default nominal,
' tax and department codes, the financial year start, VAT flags and analysis labels from fixed
' offsets. Verbose log entries are written before opening, after opening and after publishing.
Imports Sage50FileLayout

Partial Module SageRecordReader


    Friend Sub LoadSetupData()

        Dim _setupData As New SetupDataFunctions.SetupData

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54102038), 26000, 26, 0)
        Dim SETsection As List(Of Byte()) = RecordFile.OpenRecords(StringTable.GetString(-54349602), Sage50FileLayout.Sage50AccountsDtaFile.SETUP, -1, -1)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54102072), 26001, 26, 0)

        ' Only the first record is used; unlike LoadTaxCodes there is no count check, so a Nothing
        ' list raises NullReferenceException and an empty one ArgumentOutOfRangeException.
        Dim sdiRecord As Byte() = SETsection(0)

        ' Company address lines are 60-character fields 61 bytes apart, from 64 to 308, after the
        ' name at 3.
        _setupData.ADDRESS_1 = ReadCp1252String(sdiRecord, 64, 60).Trim
        _setupData.ADDRESS_2 = ReadCp1252String(sdiRecord, 125, 60).Trim
        _setupData.ADDRESS_3 = ReadCp1252String(sdiRecord, 186, 60).Trim
        _setupData.ADDRESS_4 = ReadCp1252String(sdiRecord, 247, 60).Trim
        _setupData.ADDRESS_5 = ReadCp1252String(sdiRecord, 308, 60).Trim
        _setupData.ALLOW_NEGATIVE_STOCK = ReadUInt16(sdiRecord, 4770)
        _setupData.BASE_CURRENCY = ReadInt16(sdiRecord, 4768)
        _setupData.BUDGETING_TYPE = ReadInt16(sdiRecord, 10792)
        _setupData.CHARITY_ENABLED = sdiRecord(10686)
        _setupData.CLOSED_LEDGER_CHECK_DATE = ReadDate(sdiRecord, 11723)
        _setupData.CLOSED_LEDGER_DATE_CONTROL_ENABLED = sdiRecord(11719)
        _setupData.COUNTRY_CODE = ReadCp1252String(sdiRecord, 6369, 2).Trim
        _setupData.DEFAULT_CHART = ReadInt16(sdiRecord, 1057)
        _setupData.DEPARTMENTS_LABEL = ReadCp1252String(sdiRecord, 4927, 10).Trim
        _setupData.E_MAIL = ReadCp1252String(sdiRecord, 4190, 255).Trim
        ' The financial year start is split into a one-byte month at 1059 and a 16-bit year at
        ' 1060.
        _setupData.FINYEAR_MONTH = sdiRecord(1059)
        _setupData.FINYEAR_YEAR = ReadInt16(sdiRecord, 1060)
        _setupData.FLAT_RATE_VAT_PERCENT = ReadDouble(sdiRecord, 11612)
        ' The three invoice and three purchase order analysis labels are ten-character fields 11
        ' bytes apart, from 3828 and from 3861.
        _setupData.INVOICE_ANALYSIS_1_LABEL = ReadCp1252String(sdiRecord, 3828, 10).Trim
        _setupData.INVOICE_ANALYSIS_2_LABEL = ReadCp1252String(sdiRecord, 3839, 10).Trim
        _setupData.INVOICE_ANALYSIS_3_LABEL = ReadCp1252String(sdiRecord, 3850, 10).Trim
        _setupData.ITEM_AMENDABLE = ReadInt16(sdiRecord, 1053)
        _setupData.MAJOR_VERSION = sdiRecord(0)
        _setupData.PROGRAM_TYPE = ReadInt16(sdiRecord, 4758)
        _setupData.NAME = ReadCp1252String(sdiRecord, 3, 60).Trim
        _setupData.NON_VATABLE_TAX_CODE = ReadInt16(sdiRecord, 3910)
        _setupData.PO_ANALYSIS_1_LABEL = ReadCp1252String(sdiRecord, 3861, 10).Trim
        _setupData.PO_ANALYSIS_2_LABEL = ReadCp1252String(sdiRecord, 3872, 10).Trim
        _setupData.PO_ANALYSIS_3_LABEL = ReadCp1252String(sdiRecord, 3883, 10).Trim
        _setupData.PURCHASE_DEPARTMENT = ReadInt16(sdiRecord, 885)
        _setupData.PURCHASE_NOMINAL = ReadCp1252String(sdiRecord, 810, 8).Trim
        _setupData.PURCHASE_TAXCODE = ReadUInt16(sdiRecord, 891)
        _setupData.SALES_NOMINAL = ReadCp1252String(sdiRecord, 457, 8).Trim
        _setupData.STOCK_CATEGORY = ReadInt16(sdiRecord, 1013)
        _setupData.STOCK_DEPARTMENT = ReadInt16(sdiRecord, 1009)
        _setupData.STOCK_NOMINAL = ReadCp1252String(sdiRecord, 991, 8).Trim
        _setupData.STOCK_PURCHASE_NOMINAL = ReadCp1252String(sdiRecord, 1015, 8).Trim
        _setupData.STOCK_QTYDP = ReadInt16(sdiRecord, 1051)
        _setupData.STOCK_TAXCODE = ReadInt16(sdiRecord, 1011)
        _setupData.STOCK_UNITDP = ReadInt16(sdiRecord, 1049)
        _setupData.STOCK_UNITS = ReadCp1252String(sdiRecord, 1000, 8).Trim
        _setupData.TELEPHONE = ReadCp1252String(sdiRecord, 3942, 30).Trim
        _setupData.VAT_CASH_FLAG = sdiRecord(1066)
        _setupData.VAT_REG_NUMBER = ReadCp1252String(sdiRecord, 4004, 20).Trim
        _setupData.VAT_REGISTERED_FLAG = sdiRecord(3913)
        _setupData.VAT_SCHEME_FLAG = sdiRecord(1066)
        ' The S1 to S3 tax codes are consecutive 16-bit values at 3822, 3824 and 3826.
        _setupData.S1_TAX_CODE = ReadInt16(sdiRecord, 3822)
        _setupData.S2_TAX_CODE = ReadInt16(sdiRecord, 3824)
        _setupData.S3_TAX_CODE = ReadInt16(sdiRecord, 3826)

        ' Publishing happens only after every field is read, so any earlier exception skips
        ' setSetupData entirely.
        SetupDataFunctions.SetupData.setSetupData(_setupData)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54102521), 26002, 26, 0)

    End Sub

End Module
