Imports System.IO

Public Class DtaFileStoreTests

    ''' <summary>
    ''' Builds a record with every field filled; only the code and description vary between tests.
    ''' StartDateDays is a day count, and the first test reads 366 back as 1 January 1971.
    ''' </summary>
    Private Shared Function Asset(code As String, description As String) As DtaFileStore.TransactionRecord
        Return New DtaFileStore.TransactionRecord With {.Code = code, .Description = description, .Location = "Office", .Employee = "", .SerialNumber = "SN1",
            .Notes = "", .SupplierAccount = "SUP1", .BalanceSheetNominal = "0030", .ProfitLossNominal = "8000", .CategoryNumber = 2, .TypeNumber = 1,
            .Cost = 1200D, .BookValue = 900D, .DepreciationRate = 25, .StartDateDays = 366, .EntryDateDays = 400}
    End Function

    ''' <summary>
    ''' Points the store at a fresh random temp folder that holds an empty ASTIDX.INI. Each test
    ''' therefore starts with no records and no index entries.
    ''' </summary>
    Private Shared Sub UseNewCompanyFolder()
        CompanyPaths.CompanyDirectory = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(CompanyPaths.CompanyDirectory)
        File.WriteAllBytes(Path.Combine(CompanyPaths.CompanyDirectory, "ASTIDX.INI"), New Byte() {})
        CompanyData.CompanyNumber = 25
    End Sub

    ''' <summary>
    ''' Assets are appended to the data file, indexed by code in sorted order, and read back.
    ''' </summary>
    <Fact>
    Public Sub SavedAssetsAreIndexedSortedAndReadBack()
        UseNewCompanyFolder()
        DtaFileStore.SaveTransactionWithIndex(Asset("VAN1", "Delivery van"), New DtaFileStore.IndexEntry With {.AccountCode = "VAN1"})
        DtaFileStore.SaveTransactionWithIndex(Asset("DESK1", "Desk"), New DtaFileStore.IndexEntry With {.AccountCode = "DESK1"})

        ' Each save appends one fixed-size record, so two saves give a file of 2 × 403 bytes.
        Assert.Equal(2 * 403, New FileInfo(Path.Combine(CompanyPaths.CompanyDirectory, "ASTDATA.DTA")).Length)
        ' The index is kept sorted by code, so DESK1 comes first though it was saved second.
        ' Lookups ignore case and give -1 for an absent code.
        Assert.Equal({"DESK1", "VAN1"}, DtaFileStore.ReadIndex().Select(Function(e) e.AccountCode).ToArray())
        Assert.Equal(2, DtaFileStore.FindIndexPosition("van1"))
        Assert.Equal(-1, DtaFileStore.FindIndexPosition("CAR1"))

        Dim assets = DtaFileStore.LoadAllTransactions()
        ' Records come back in file order with 1-based record numbers, independent of the sorted
        ' index.
        Assert.Equal({"VAN1", "DESK1"}, assets.Select(Function(a) a.Code).ToArray())
        Assert.Equal(2, assets(1).RecordNumber)
        Dim desk = DtaFileStore.LoadTransactionAt(2)
        Assert.Equal("Desk", desk.Description)
        Assert.Equal(1200D, desk.Cost)
        Assert.Equal(#1/1/1971#, desk.StartDate)
    End Sub

    ''' <summary>
    ''' A saved asset with a record number is written over its record, and its index entry stays one.
    ''' </summary>
    <Fact>
    Public Sub SavingAnExistingAssetRewritesItsRecord()
        UseNewCompanyFolder()
        DtaFileStore.SaveTransactionWithIndex(Asset("VAN1", "Delivery van"), New DtaFileStore.IndexEntry With {.AccountCode = "VAN1"})
        Dim van = DtaFileStore.LoadTransactionAt(1)
        van.Description = "Van, resprayed"
        ' The loaded record carries record number 1, so this save overwrites it instead of
        ' appending. The index still maps VAN1 to id 1.
        DtaFileStore.SaveTransactionWithIndex(van, New DtaFileStore.IndexEntry With {.AccountCode = "VAN1"})

        Assert.Equal("Van, resprayed", DtaFileStore.LoadAllTransactions().Single().Description)
        Assert.Equal("1", DtaFileStore.FindIndexEntry("van1").Id)
        Assert.Null(DtaFileStore.FindIndexEntry("CAR1"))
    End Sub

End Class
