Imports AdvantageCommonCode

''' <summary>
''' The spreadsheet import of transactions and the rules it rests on, and the batch load of purchase
''' orders through their index file.
''' </summary>
Public Class ImportAndOrderTests

    <Fact>
    Public Sub TypeCodesGiveTheirStoredNumbersAndUnknownCodesNone()
        Assert.Equal(15, HeaderData.getSdoIntegerForTypeString("JD"))
        Assert.Equal("BP", HeaderData.sdoIntegerToType(HeaderData.getSdoIntegerForTypeString("BP")).type)
        Assert.Equal(0, HeaderData.getSdoIntegerForTypeString("XX"))
        Assert.Equal(0, HeaderData.getSdoIntegerForTypeString(Nothing))
    End Sub

    <Fact>
    Public Sub AReversingJournalSwapsDebitAndCreditOnTheReversalDate()
        Dim journal As New HeaderData With {.type = "JC", .typeAsSdoInteger = 16, .ref = "ACCR", .[DATE] = New Date(2024, 1, 31),
                                            .reversalDate = New Date(2024, 2, 1), .doReversal = True}
        journal.splits.Add(New SplitData With {.extraRef = "JAN", .netAmount = 100D})

        Dim reversed As HeaderData = journal.reverseJournal("REV-", "R-")

        Assert.Equal("JD", reversed.type)
        Assert.Equal(15, reversed.typeAsSdoInteger)
        Assert.Equal(New Date(2024, 2, 1), reversed.DATE)
        Assert.False(reversed.doReversal)
        Assert.Equal("REV-ACCR", reversed.ref)
        Assert.Equal("R-JAN", reversed.splits(0).extraRef)
        Assert.Equal(100D, reversed.splits(0).netAmount)
        ' The original is left as it was.
        Assert.Equal("JAN", journal.splits(0).extraRef)
    End Sub

    ''' <summary>
    ''' Job: the cache load of purchase orders. The index gives each order's number and its record
    ''' in the data file; a skip marker in the index is passed over. The folder setting's key and
    ''' the file names are hidden: the test names them by the program's own expressions.
    ''' </summary>
    <Fact>
    Public Sub PurchaseOrdersAreReadThroughTheirIndex()
        UseProductCode(26)
        Dim folder As String = NewDataFolder() & IO.Path.DirectorySeparatorChar
        Globals.CurrentCompany = New Company()
        Globals.CurrentCompany.SetId(0)
        Settings.addParameter(StringTable.GetString(-54343222), StringTable.GetString(-54343222), folder, "", Settings.ParameterType.FOLDER, False, False, Settings.SettingsSection.GLOBALS, False, Nothing)

        Dim index(2 * 12 - 1) As Byte
        Sage50FileLayout.WriteFixedString(index, "NOTHING", 0, 7)
        Sage50FileLayout.WriteFixedString(index, "0000042", 12, 7)
        Sage50FileLayout.WriteInt32(index, 2, 20)
        Dim size As Integer = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.PUORDER)
        Dim orders(2 * size - 1) As Byte
        Sage50FileLayout.WriteFixedString(orders, "ACME01", size + 4, 8)
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & PurchaseOrderFunctions.PurchaseOrder.INDEX_FILE_NAME, index)
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & PurchaseOrderFunctions.PurchaseOrder.DATA_FILE_NAME, orders)

        Dim rows = PurchaseOrderFunctions.PurchaseOrder.loadBatchFromSageFile(1).GetRows()

        Assert.Single(rows)
        Dim order = CType(rows(0).GetObject(), PurchaseOrderFunctions.PurchaseOrder)
        Assert.Equal("42", order.ORDER_NUMBER)
        Assert.Equal("ACME01", order.ACCOUNT_REF)
        Assert.Equal(2, order.RecordNumber)
    End Sub

    ''' <summary>
    ''' The search of purchase order lines by their order number (at 305) gives each line its own
    ''' record number in the item file. The file name is the program's own expression.
    ''' </summary>
    <Fact>
    Public Sub PurchaseOrderLinesFoundByOrderKeepTheirOwnRecordNumbers()
        UseProductCode(26)
        Dim folder As String = NewDataFolder() & IO.Path.DirectorySeparatorChar
        Globals.CurrentCompany = New Company()
        Globals.CurrentCompany.SetId(0)
        Settings.addParameter(StringTable.GetString(-54343222), StringTable.GetString(-54343222), folder, "", Settings.ParameterType.FOLDER, False, False, Settings.SettingsSection.GLOBALS, False, Nothing)
        Dim size As Integer = Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.PUOITEM)
        Dim items(3 * size - 1) As Byte
        For Each line In {(1, "BOLT", 7), (2, "NUT", 9), (3, "WASHER", 7)}
            Sage50FileLayout.WriteFixedString(items, line.Item2, (line.Item1 - 1) * size, 30)
            Sage50FileLayout.WriteInt32(items, line.Item3, (line.Item1 - 1) * size + 305)
        Next
        IO.File.WriteAllBytes(RecordFile.GetDataDirectory() & StringTable.GetString(-54347303), items)

        Dim lines = LineItemFunctions.LineItem.searchPurchaseOrderLineItems(LedgerDocumentFunctions.SageDocumentType.PURCHASE_ORDER, 305, 4, False, New HashSet(Of Integer) From {7})

        Assert.Equal({"BOLT", "WASHER"}, lines.Select(Function(l) l.STOCK_CODE).ToArray())
        Assert.Equal({1UI, 3UI}, lines.Select(Function(l) l.RecordNumber).ToArray())
    End Sub

    Private Shared Function SheetRow(ParamArray values As String()) As SpreadsheetRow
        Dim row As New SpreadsheetRow()
        For Each value As String In values
            row.cells.Add(New SpreadsheetCell(value, String.Empty, 0))
        Next
        Return row
    End Function

    ''' <summary>
    ''' Job: a transaction sheet becomes headers. The settings name the column headings (their keys are
    ''' hidden: the test names them by the program's own expressions); the record lists are the ones
    ''' the service loads. Two bank payments with the same reference become one header, a balanced
    ''' journal pair passes, and the row with an unknown bank account is rejected with one line. A sheet
    ''' with no tax code column gives a customer's row the customer's default tax code.
    ''' </summary>
    <Fact>
    Public Sub ASheetOfPaymentsAndAJournalBecomesHeadersAndAnUnknownAccountIsRejected()
        Dim values As New Dictionary(Of String, String) From {
            {StringTable.GetString(-54009896), "Type"}, {StringTable.GetString(-54010260), "Account"}, {StringTable.GetString(-54010157), "Nominal"},
            {StringTable.GetString(-54010855), "Date"}, {StringTable.GetString(-54011085), "Ref"}, {StringTable.GetString(-54011060), "Details"},
            {StringTable.GetString(-54010909), "Net"}, {StringTable.GetString(-54011295), "Tax code"}, {StringTable.GetString(-54011145), "Tax"},
            {"transactionReversingRefPrefix", "REV"}, {"transactionReversingExtraRefPrefix", "REV"}, {"transactionAllocationReferences", ""},
            {"duplicateRefWarningsGenerate", TransactionFunctions.duplicateReferenceWarningOptions(0)}}
        For Each unused As Integer In {-54010441, -54010707, -54011531, -54011409, -54011797, -54011661, -54012061, -54011938, -54012343, -54022776, -54022922}
            values.Add(StringTable.GetString(unused), "")
        Next
        TestSettings.NewSettings(IO.Path.GetTempPath(), values)
        SetupDataFunctions.SetupData.setSetupData(New SetupDataFunctions.SetupData With {.BASE_CURRENCY = 0})
        CurrencyFunctions.Currency.setCurrencies(New List(Of CurrencyFunctions.Currency) From {New CurrencyFunctions.Currency With {.id = 0, .CODE = "GBP", .EXCHANGE_RATE = 1D}})
        BankFunctions.BankCode.setBankCodes(New List(Of BankFunctions.BankCode) From {New BankFunctions.BankCode With {.ACCOUNT_REF = "1200"}, New BankFunctions.BankCode With {.ACCOUNT_REF = "1210"}})
        NominalFunctions.NominalCode.setNominalCodes(New List(Of NominalFunctions.NominalCode) From {
            New NominalFunctions.NominalCode With {.ACCOUNT_REF = "7500"}, New NominalFunctions.NominalCode With {.ACCOUNT_REF = "7501"}, New NominalFunctions.NominalCode With {.ACCOUNT_REF = "2200"}})
        Dim rows As New List(Of SpreadsheetRow) From {
            SheetRow("Type", "Account", "Nominal", "Date", "Ref", "Details", "Net", "Tax code", "Tax"),
            SheetRow("BP", "1200", "7500", "2026-01-10", "CHQ1", "Paper", "100", "T1", "20"),
            SheetRow("BP", "1210", "7500", "2026-01-11", "CHQ2", "Stamps", "30", "0", "0"),
            SheetRow("BP", "1200", "7501", "2026-01-10", "CHQ1", "Ink", "50", "t1", "10"),
            SheetRow("JD", "", "7500", "2026-01-12", "ACC1", "Accrual", "80", "T9", "0"),
            SheetRow("JC", "", "2200", "2026-01-12", "ACC1", "Accrual", "80", "T9", "0"),
            SheetRow("BP", "9999", "7500", "2026-01-12", "CHQ3", "Unknown", "10", "T1", "2")}
        Dim importer As New TransactionImporter()

        importer.BuildTransactions(New ExcelWorksheet("Sheet1", rows.Count, 9, rows), New Dictionary(Of String, Dictionary(Of String, String)))

        Assert.Equal({7}, importer.ErrorsByRow.Keys.ToArray())
        Assert.Equal({"Bank code 9999 not found in bank code list."}, importer.ErrorsByRow(7).ToArray())
        Assert.Equal({"BP", "BP", "JD", "JC"}, importer.Headers.Select(Function(h) h.type).ToArray())
        Dim cheque As HeaderData = importer.Headers(0)
        Assert.Equal({"Paper", "Ink"}, cheque.splits.Select(Function(s) s.details).ToArray())
        Assert.Equal({1, 1}, cheque.splits.Select(Function(s) CInt(s.taxCode)).ToArray())
        Assert.Equal(150D, cheque.getNetAmount())
        Assert.Equal(30D, cheque.getTaxAmount())
        Assert.Equal(30D, importer.Headers(1).getNetAmount())

        ' A sheet with no tax code column: a customer's row takes the customer's default tax code.
        CustomerFunctions.Customer.setCustomers(New List(Of CustomerFunctions.Customer) From {New CustomerFunctions.Customer With {.ACCOUNT_REF = "C1", .DEF_TAX_CODE = 7}}, True, False)
        rows = New List(Of SpreadsheetRow) From {SheetRow("Type", "Account", "Nominal", "Date", "Ref", "Details", "Net", "Tax"), SheetRow("SI", "C1", "7500", "2026-01-13", "INV1", "Goods", "100", "0")}
        importer = New TransactionImporter()
        importer.BuildTransactions(New ExcelWorksheet("Sheet1", rows.Count, 8, rows), New Dictionary(Of String, Dictionary(Of String, String)))
        Assert.Equal(7, CInt(importer.Headers.Single().splits(0).taxCode))
    End Sub

    ''' <summary>
    ''' Shown duplicate warnings take their row out of the import after an earlier row was rejected:
    ''' row 2 was rejected, rows 3 to 5 accepted, and row 4 is the duplicate.
    ''' </summary>
    <Fact>
    Public Sub ADuplicateRowLeavesTheImportAfterAnEarlierRowWasRejected()
        TestSettings.NewSettings(IO.Path.GetTempPath(), New Dictionary(Of String, String) From {{"warningshowDuplicates", "True"}})
        Dim rows As New List(Of SpreadsheetRow) From {SheetRow("Ref"), SheetRow("BAD"), SheetRow("A"), SheetRow("DUP"), SheetRow("C")}
        Dim importer As New TransactionImporter()
        importer.RejectedRows.AddRange({rows(0), rows(1)})
        importer.ErrorsByRow.Add(2, New List(Of String) From {"Bank code BAD not found in bank code list."})
        For Each row In {(3, "A"), (4, "DUP"), (5, "C")}
            importer.Headers.Add(New HeaderData With {.spreadsheetRowNumber = row.Item1, .ref = row.Item2})
        Next
        importer.ReferenceMatches.Add(4, New List(Of String) From {"Duplicate reference"})

        importer.RestoreRejectedRows(New ExcelWorksheet("Sheet1", rows.Count, 1, rows))

        Assert.Equal({"A", "C"}, importer.Headers.Select(Function(h) h.ref).ToArray())
        Assert.Same(rows(3), importer.RejectedRows.Last())
        Assert.Equal({2, 4}, importer.ErrorsByRow.Keys.ToArray())
    End Sub

    ''' <summary>
    ''' The rules under the import: a tax code with or without its T, in either case; the journal
    ''' balance of a batch; the known types that can't be posted.
    ''' </summary>
    <Fact>
    Public Sub TaxCodesDecodeJournalsMustBalanceAndProjectTypesAreRefused()
        Assert.Equal(1, TransactionFunctions.DecodeTaxCode("T1"))
        Assert.Equal(1, TransactionFunctions.DecodeTaxCode("t1"))
        Assert.Equal(9, TransactionFunctions.DecodeTaxCode("9"))
        Assert.Throws(Of FatalException)(Function() TransactionFunctions.DecodeTaxCode("X1"))
        Assert.Throws(Of FatalException)(Function() TransactionFunctions.DecodeTaxCode(""))

        Dim debit As New HeaderData(TransactionFunctions.TransactionTypes.sdoJD, "A")
        debit.splits.Add(New SplitData With {.netAmount = 80D})
        Dim credit As New HeaderData(TransactionFunctions.TransactionTypes.sdoJC, "A")
        credit.splits.Add(New SplitData With {.netAmount = 60D, .taxAmount = 20D})
        Assert.Empty(HeaderData.ensureTransactionImportsBalance(New List(Of HeaderData) From {debit, credit}))
        credit.splits(0).taxAmount = 0D
        Assert.Single(HeaderData.ensureTransactionImportsBalance(New List(Of HeaderData) From {debit, credit}))

        Assert.True(HeaderData.disallowedTransactionType("CC"))
        Assert.False(HeaderData.disallowedTransactionType("BP"))
        Assert.False(HeaderData.disallowedTransactionType("XX"))
    End Sub

End Class
