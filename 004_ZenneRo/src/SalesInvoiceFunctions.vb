Imports System.Reflection
Imports AdvantageCommonCode

''' <summary>
''' Sales invoices, read from the accounts invoice file for product versions 19 to 31, each
''' version with its own record parser; the record number is the invoice number.
''' </summary>
Module SalesInvoiceFunctions

    ''' <summary>
    ''' An invoice document. The shared members keep one process-wide list of invoice headers, which
    ''' is read from the invoice file on first use or on a forced reload and then reused.
    ''' </summary>
    <Serializable()>
    <Obfuscation(Exclude:=True, Feature:="renaming", ApplyToMembers:=True, StripAfterObfuscation:=False)>
    Public Class Invoice
        Inherits LedgerDocumentFunctions.LedgerDocument

        ''' <summary>
        ''' Guards invoiceList: setInvoices swaps the list and getInvoices filters it, both while
        ''' holding this lock.
        ''' </summary>
        Private Shared invoiceLock As New Object
        Private Shared invoiceList As List(Of Invoice) = Nothing
        ''' <summary>
        ''' Only setInvoices sets this flag. Once it is True, getInvoices reuses the held list until
        ''' forceReload is passed.
        ''' </summary>
        Private Shared invoiceListLoaded As Boolean = False

        Public Sub New()
            ' Every invoice starts with the INVOICE document type. The order-line constructor
            ' keeps that type because it chains here first.
            documentType = LedgerDocumentFunctions.SageDocumentType.INVOICE
        End Sub

        ''' <summary>
        ''' The header of an invoice for one order line of the order system; the caller adds the lines.
        ''' </summary>
        Friend Sub New(orderLine As LineItemFunctions.IxnorexOrderLineTO, accountRef As String)
            Me.New()
            ' Copies the account, name, five address lines, PO number and sales rep from the order
            ' line, and stores the order URN as text in NOTES_1.
            SalesOrderFunctions.setHeaderFromOrderLine(Me, orderLine, accountRef)
            ' The invoice takes the order line's insert date. No line item is added here, unlike
            ' the SalesOrder constructor.
            INVOICE_DATE = orderLine.dateOfInsert
        End Sub

        Public Overrides Function Clone() As Object
            ' MemberwiseClone would leave the copy sharing the original's lineItems list. A new
            ' list is made instead, so adding or removing lines on the copy leaves the original
            ' alone, although both lists still refer to the same LineItem objects.
            Dim copy As Invoice = DirectCast(MemberwiseClone(), Invoice)
            copy.lineItems = New List(Of LineItemFunctions.LineItem)(lineItems)
            Return copy
        End Function

        Public Overrides Function toCode() As String
            Return CStr(INVOICE_NUMBER)
        End Function

        Friend Shared Function isInvoiceListLoaded() As Boolean
            Return invoiceListLoaded
        End Function

        Friend Shared Sub setInvoices(invoices As List(Of Invoice))
            ' A Nothing list is ignored, so the held list and the loaded flag stay as they were.
            If invoices Is Nothing Then Exit Sub
            SyncLock invoiceLock
                ' The caller's list is copied, so its later changes don't reach the cache, but the
                ' Invoice objects themselves are shared.
                invoiceList = New List(Of Invoice)(invoices)
                invoiceListLoaded = True
            End SyncLock
        End Sub

        Friend Shared Function getInvoices(connectionMode As Constants.ConnectionMode, forceReload As Boolean, firstInvoiceNumber As Integer) As List(Of Invoice)
            ' On a forced or first call, the whole file is read and the cache is replaced before
            ' the filter runs.
            If forceReload OrElse Not invoiceListLoaded Then setInvoices(readInvoicesFromDataFile())
            SyncLock invoiceLock
                ' Returns a new list of the invoices numbered at or above firstInvoiceNumber.
                ' Passing 0 returns them all, because numbers read from the file start at 1.
                Return invoiceList.Where(Function(i) i.INVOICE_NUMBER >= firstInvoiceNumber).ToList()
            End SyncLock
        End Function

        Friend Shared Function getInvoiceByInvRef(invoiceNumber As Integer) As Invoice
            ' Loads the cache on first use and returns Nothing when no invoice has that number. If
            ' several share it, the first in file order wins.
            Return getInvoices(Constants.ConnectionMode.Direct, False, 0).FirstOrDefault(Function(i) i.INVOICE_NUMBER = invoiceNumber)
        End Function

        ''' <summary>
        ''' Deleting goes through the accounts package's own interface, which is not part of this
        ''' build; the call fails as a refused delete does.
        ''' </summary>
        Friend Sub delete()
            ' Always throws, so the caller sees the same RecoverableException as for a refused
            ' delete; neither the file nor the cache changes.
            Throw New RecoverableException("The accounts package did not delete invoice " & INVOICE_NUMBER & ".")
        End Sub

        Friend Shared Property DATA_FILE_NAME As String = "INVOICE"

        Friend Shared Property DATA_FILE_TYPE As Integer = Sage50FileLayout.Sage50AccountsDtaFile.INVOICE

        ''' <summary>
        ''' Up to 999 records from the given record number on. The invoice number is read from the record.
        ''' </summary>
        Friend Shared Function loadBatchFromSageFile(nextRecordNumberToLoad As Integer) As SageDataBatch
            ' Passes the batch loader two callbacks: getDocumentNumberFromRecord gives each
            ' record's key and getInvoiceFromDtaRecord builds the invoice.
            Return LoadBatch(nextRecordNumberToLoad, Nothing, 0, DATA_FILE_NAME, DATA_FILE_TYPE, Nothing, Nothing, AddressOf getDocumentNumberFromRecord, AddressOf getInvoiceFromDtaRecord)
        End Function

        ''' <summary>
''' The document number, the Int32 in front of the account reference at byte 4.
''' </summary>
Friend Shared Function getDocumentNumberFromRecord(dataFileRow As Byte()) As Object
    ' Reads bytes 0 to 3 of the record.
    Return Sage50FileLayout.ReadInt32(dataFileRow, 0)
End Function

        ''' <summary>
        ''' Reads one record with the parser of the data version; a deleted record gives Nothing.
        ''' </summary>
        Friend Shared Function getInvoiceFromDtaRecord(ByVal sageVersion As Integer, dataFileRow As Byte(), ByVal indexKey As Object, ByVal dataFileRecordNumber As Integer, ByVal isDataCacheLoad As Boolean) As SageDataObject
            Dim result As Invoice = Nothing
            Try
                ' A version with no case here, such as 19 or 20, leaves result Nothing, so its
                ' records come back as Nothing, the same as deleted ones.
                Select Case sageVersion
                    ' CInt converts the boxed key. A key that can't be converted throws
                    ' InvalidCastException, which the Catch below does not handle.
                    Case 21 : result = SageRecordParser3.ParseSalesInvoice(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 22 : result = RecordParser.ParseSalesInvoice(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 23 : result = SageRecordParser4.ParseSalesInvoice(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 24 : result = RecordParsers.ParseSalesInvoice(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 25 : result = SageRecordParser2.ParseSalesInvoice(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 26 : result = SageRecordReader.BuildSalesInvoice(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 27 : result = SageRecordMapper.MapSalesInvoice(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 28 : result = RecordMapper.ReadSalesInvoice(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 29 : result = RecordLoader.LoadSalesInvoice(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 30 : result = SageRecordMapper2.ParseSalesInvoice(CInt(indexKey), dataFileRow, isDataCacheLoad)
                    Case 31 : result = RecordParser2.ParseSalesInvoice(CInt(indexKey), dataFileRow, isDataCacheLoad)
                End Select
            Catch ex As InvalidRecordException
                ' Only InvalidRecordException is treated as a deleted record; any other exception
                ' from a parser goes on to the caller.
                Return Nothing
            End Try
            ' RecordNumber is the record's place in the file, given by the caller. It is separate
            ' from the document number that came from the key.
            If result IsNot Nothing Then result.RecordNumber = dataFileRecordNumber
            Return result
        End Function

        Private Shared Function readInvoicesFromDataFile() As List(Of Invoice)
            Dim sageVersion As Integer = SageAccountsSession.GetProductCode()
            ' Protects the parser table in parseInvoice. For example, version 18 or 32 throws here
            ' before the file is opened.
            If sageVersion < 19 OrElse sageVersion > 31 Then
                Throw New RecoverableException("Invoices cannot be read from accounts version " & sageVersion & ".")
            End If
            Dim invoices As New List(Of Invoice)
            Dim rows As List(Of Byte()) = RecordFile.OpenRecords("INVOICE.DTA", Sage50FileLayout.Sage50AccountsDtaFile.INVOICE, -1, -1)
            ' i counts from 1 and serves as both invoice number and record number. For example,
            ' the third row, rows(2), becomes invoice 3 with RecordNumber 3.
            For i As Integer = 1 To rows.Count
                Try
                    ' A deleted row throws InvalidRecordException and is skipped. i still
                    ' advances, so the rows after it keep their own numbers.
                    Dim invoice As Invoice = parseInvoice(sageVersion, i, rows(i - 1))
                    invoice.RecordNumber = i
                    invoices.Add(invoice)
                Catch ex As InvalidRecordException
                    ' A deleted record keeps its number but is not an invoice.
                End Try
            Next
            Return invoices
        End Function

        ''' <summary>
        ''' The header only: each parser's flag is set to leave the line items out.
        ''' </summary>
        Private Shared Function parseInvoice(sageVersion As Integer, invoiceNumber As Integer, row As Byte()) As Invoice
            ' Case Else is reached only by version 31, because readInvoicesFromDataFile rejects
            ' anything outside 19 to 31 first.
            Select Case sageVersion
                Case 19 : Return LedgerRecordReader.BuildInvoice(invoiceNumber, row, True)
                Case 20 : Return SageRecordParser.ReadInvoice(invoiceNumber, row, True)
                Case 21 : Return SageRecordParser3.ParseSalesInvoice(invoiceNumber, row, True)
                Case 22 : Return RecordParser.ParseSalesInvoice(invoiceNumber, row, True)
                Case 23 : Return SageRecordParser4.ParseSalesInvoice(invoiceNumber, row, True)
                Case 24 : Return RecordParsers.ParseSalesInvoice(invoiceNumber, row, True)
                Case 25 : Return SageRecordParser2.ParseSalesInvoice(invoiceNumber, row, True)
                Case 26 : Return SageRecordReader.BuildSalesInvoice(invoiceNumber, row, True)
                Case 27 : Return SageRecordMapper.MapSalesInvoice(invoiceNumber, row, True)
                Case 28 : Return RecordMapper.ReadSalesInvoice(invoiceNumber, row, True)
                Case 29 : Return RecordLoader.LoadSalesInvoice(invoiceNumber, row, True)
                Case 30 : Return SageRecordMapper2.ParseSalesInvoice(invoiceNumber, row, True)
                Case Else : Return RecordParser2.ParseSalesInvoice(invoiceNumber, row, True)
            End Select
        End Function

    End Class

End Module
