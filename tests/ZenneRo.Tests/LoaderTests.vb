''' <summary>
''' The per-record factories that the batch loaders hand each data-file record to: they pick the
''' parser of the data version, take the key from the record and skip deleted records.
''' </summary>
<Collection("Data file session")>
Public Class LoaderTests

    <Fact>
    Public Sub ACustomerRecordIsReadByItsVersionsParserAndKeepsItsRecordNumber()
        UseProductCode(26)
        ' The buffer is one version-26 SALES record.
        Dim record(Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.SALES) - 1) As Byte
        ' The account reference takes 8 bytes at offset 0, and the name takes 60 bytes at offset
        ' 9.
        Sage50FileLayout.WriteFixedString(record, "ACME01", 0, 8)
        Sage50FileLayout.WriteFixedString(record, "Acme Supplies Ltd", 9, 60)

        ' The record number passed in (7) is the one getRecordNumber later returns.
        Dim customer = CType(CustomerFunctions.Customer.getCustomerFromDtaRecord(26, record, Nothing, 7, True), CustomerFunctions.Customer)
        Assert.Equal("ACME01", customer.ACCOUNT_REF)
        Assert.Equal(7, customer.getRecordNumber())

        ' A deleted record is skipped rather than failing the batch, and a version without a
        ' parser gives no record.
        record(0) = 255
        ' With the first byte set to 255, the record counts as deleted and the factory returns
        ' Nothing.
        Assert.Null(CustomerFunctions.Customer.getCustomerFromDtaRecord(26, record, Nothing, 8, True))
        ' The same bytes under version 20 also give Nothing.
        Assert.Null(CustomerFunctions.Customer.getCustomerFromDtaRecord(20, record, Nothing, 8, True))
    End Sub

    <Fact>
    Public Sub AHeaderRecordNamesItsTransactionTypeAndAccount()
        UseProductCode(26)
        Dim record(Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.HEADER) - 1) As Byte
        ' Type byte 11 is expected to read as "BP", "Bank Payment". The account reference sits at
        ' offset 1, the bank code at 10 and a double amount at 152.
        record(0) = 11
        Sage50FileLayout.WriteFixedString(record, "BETA02", 1, 8)
        Sage50FileLayout.WriteFixedString(record, "1200", 10, 8)
        Sage50FileLayout.WriteDouble(record, 250.0, 152)

        ' The account reference is read from the record first and passed back into the factory.
        Dim header = CType(HeaderData.getHeaderDataFromDtaRecord(26, record, HeaderData.getAccountRefFromHeader(record), 3, True), HeaderData)
        Assert.Equal("BETA02", header.ACCOUNT_REF)
        Assert.Equal("1200", header.BANK_CODE)
        Assert.Equal("BP", header.type)
        Assert.Equal("Bank Payment", header.typeName)
        Assert.Equal(3, header.getRecordNumber())
        ' A type number with no match gives an empty type string instead of an error.
        Assert.Equal(String.Empty, HeaderData.sdoIntegerToType(99).type)
    End Sub

    <Fact>
    Public Sub AnInvoiceTakesItsNumberFromTheRecord()
        UseProductCode(26)
        Dim record(Sage50FileLayout.GetRecordSize(Sage50FileLayout.Sage50AccountsDtaFile.INVOICE) - 1) As Byte
        ' The invoice number is a little-endian Int32 at offset 0, and the account reference is at
        ' offset 4.
        Sage50FileLayout.WriteInt32(record, 1042, 0)
        Sage50FileLayout.WriteFixedString(record, "ACME01", 4, 8)

        ' The number is read separately and handed to the factory. toCode returns it as text,
        ' "1042".
        Dim number = SalesInvoiceFunctions.Invoice.getDocumentNumberFromRecord(record)
        Dim invoice = CType(SalesInvoiceFunctions.Invoice.getInvoiceFromDtaRecord(26, record, number, 1, True), SalesInvoiceFunctions.Invoice)
        Assert.Equal(1042, invoice.INVOICE_NUMBER)
        Assert.Equal("ACME01", invoice.ACCOUNT_REF)
        Assert.Equal("1042", invoice.toCode())
    End Sub

End Class
