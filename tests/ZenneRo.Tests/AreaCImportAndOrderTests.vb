Imports AdvantageCommonCode

''' <summary>
''' The transaction-type and reversal rules the spreadsheet import rests on, and the batch load of
''' purchase orders through their index file.
''' </summary>
Public Class AreaCImportAndOrderTests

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

End Class
