' Members that the business classes are called with and that none of their pieces holds: accessors of
' fields the pieces declare, and the small modules and classes their callers name.

''' <summary>Whether a day record's document already exists, its record number and posted flag.</summary>
Friend NotInheritable Class DocumentStatus
    ''' <summary>
    ''' Starts False, so a new DocumentStatus reads as not found until SetFound(True) is called; the
    ''' record number and posted flag start at zero in the same way.
    ''' </summary>
    Private _found As Boolean
    Private _recordNumber As Integer
    Private _postedFlag As Short

    Friend Function IsFound() As Boolean
        Return _found
    End Function
    Friend Sub SetFound(value As Boolean)
        _found = value
    End Sub
    Friend Function RecordNumber() As Integer
        Return _recordNumber
    End Function
    Friend Sub SetRecordNumber(value As Integer)
        _recordNumber = value
    End Sub
    Friend Function PostedFlag() As Short
        Return _postedFlag
    End Function
    Friend Sub SetPostedFlag(value As Short)
        _postedFlag = value
    End Sub
End Class

Partial Friend Module DocumentFileSync
    Partial Friend NotInheritable Class LookupResult
        ''' <summary>
        ''' These accessors read and write fields declared in the other part of LookupResult, with
        ''' no checks, so a getter returns exactly what the last setter stored.
        ''' </summary>
        Friend Function GetName() As String
            Return name
        End Function
        Friend Sub SetName(value As String)
            name = value
        End Sub
        Friend Function GetRecord() As Object
            Return record
        End Function
        Friend Sub SetRecord(value As Object)
            record = value
        End Sub
        Friend Function GetSucceeded() As Boolean
            Return succeeded
        End Function
        Friend Sub SetSucceeded(value As Boolean)
            succeeded = value
        End Sub
        Friend Function GetConstant() As ConstantHolder
            Return constant
        End Function
        Friend Sub SetConstant(value As ConstantHolder)
            constant = value
        End Sub
        Friend Function GetStepKind() As StepKind
            Return stepKind
        End Function
        Friend Sub SetStepKind(value As StepKind)
            stepKind = value
        End Sub
    End Class
End Module

Partial Module LedgerDocumentFunctions
    Partial Friend NotInheritable Class DocumentOptions
        ''' <summary>
        ''' Each setter writes its own field and does no checks; the flag fields are declared in the
        ''' other part of DocumentOptions.
        ''' </summary>
        Friend Sub setFlag1(value As Boolean)
            flag1 = value
        End Sub
        Friend Sub setFlag2(value As Boolean)
            flag2 = value
        End Sub
        Friend Sub setFlag3(value As Boolean)
            flag3 = value
        End Sub
        Friend Sub setFlag4(value As Boolean)
            flag4 = value
        End Sub
        Friend Sub setFlag5(value As Boolean)
            flag5 = value
        End Sub
        Friend Sub setFlag6(value As Boolean)
            flag6 = value
        End Sub
        Friend Sub setFlag7(value As Boolean)
            flag7 = value
        End Sub
        Friend Sub setFlag8(value As Boolean)
            flag8 = value
        End Sub
        Friend Sub setFlag9(value As Boolean)
            flag9 = value
        End Sub
        Friend Sub setFlag10(value As Boolean)
            flag10 = value
        End Sub
        Friend Sub setFlag11(value As Boolean)
            flag11 = value
        End Sub
        Friend Sub setFlag12(value As Boolean)
            flag12 = value
        End Sub
        Friend Sub setText(value As String)
            text = value
        End Sub
        ''' <summary>
        ''' The setter and the field have different names: setDocumentType writes
        ''' targetDocumentType.
        ''' </summary>
        Friend Sub setDocumentType(value As SageDocumentType)
            targetDocumentType = value
        End Sub
        ''' <summary>
        ''' Inside LedgerDocumentFunctions, the name DocumentStatus finds the module's own
        ''' DocumentStatus enum before the top-level DocumentStatus class.
        ''' </summary>
        Friend Sub setStatus(value As DocumentStatus)
            status = value
        End Sub
        ''' <summary>
        ''' The list is stored by reference, so the caller's later changes to it show through. The
        ''' same holds for setList2.
        ''' </summary>
        Friend Sub setList1(value As List(Of String))
            list1 = value
        End Sub
        Friend Sub setList2(value As List(Of String))
            list2 = value
        End Sub
    End Class
End Module

Partial Module PurchaseOrderFunctions
    Partial Public NotInheritable Class OrderKeys
        ''' <summary>
        ''' The note number is stored in SequenceNumber, and getGrnNumber reads that same field
        ''' back, so the two calls round-trip.
        ''' </summary>
        Friend Sub setGrnNumber(value As Integer)
            SequenceNumber = value
        End Sub
        ''' <summary>
        ''' The list is kept by reference, and getAllGrnIds returns that same instance.
        ''' </summary>
        Friend Sub setAllGrnIds(value As List(Of Integer))
            LineNumbers = value
        End Sub
        ''' <summary>The goods received note number.</summary>
        Friend Function getGrnNumber() As Integer
            Return SequenceNumber
        End Function
        ''' <summary>The record numbers of the note's lines.</summary>
        Friend Function getAllGrnIds() As List(Of Integer)
            Return LineNumbers
        End Function
    End Class

    Partial Friend NotInheritable Class AttachmentLink
        Friend Sub setAttachedDocument(value As AdvantageCommonCode.TransportClasses.AttachedDocument)
            _attachedDocument = value
        End Sub
        Friend Sub setLinkedPurchaseOrder(value As PurchaseOrder)
            _linkedPurchaseOrder = value
        End Sub
    End Class
End Module

Partial Module ProductFunctions
    Partial Public NotInheritable Class CacheState
        ''' <summary>
        ''' The overload is picked by argument type: a Boolean sets only _isSet, and a dictionary
        ''' sets only _amounts. Neither overload touches the other field.
        ''' </summary>
        Friend Sub SetState(value As Boolean)
            _isSet = value
        End Sub
        Friend Sub SetState(value As Dictionary(Of String, Decimal))
            _amounts = value
        End Sub
    End Class
End Module

Partial Module NominalFunctions
    Partial Friend NotInheritable Class SortKey
        ''' <summary>The six parts in order, each zero-padded, so keys compare part by part.</summary>
        Friend Function GetSortValue() As String
            ' D10 pads each part to at least ten digits, so an ordinal string compare matches a
            ' numeric one. For example, 9 becomes "0000000009" and sorts before "0000000010".
            ' Parts 1 to 6 with values 42,0,0,0,0,7 give
            ' "0000000042|0000000000|0000000000|0000000000|0000000000|0000000007".
            Return String.Join("|", {_part1, _part2, _part3, _part4, _part5, _part6}.Select(Function(p) p.ToString("D10")))
        End Function
    End Class
End Module

''' <summary>Lookups in the data cache: the currency table, searched by a query whose @symbol the value fills.</summary>
Friend Module Lookups
    Friend NotInheritable Class LookupTable
        Friend Shared Function getDataObject(sql As String, value As Object) As Object
            ' Every "@symbol" in the query becomes the positional marker "?", and value is passed
            ' as the only parameter.
            Dim table As DataTable = Globals.Database.ExecuteQuery(sql.Replace("@symbol", "?"), New List(Of Object) From {value}, 0)
            ' A query that returns Nothing or no rows throws instead of returning an empty
            ' Currency, and the message carries the looked-up value.
            If table Is Nothing OrElse table.Rows.Count = 0 Then Throw New LookupException("No row for " & CStr(value))
            ' If the query returns more than one row, only the first is used.
            Dim row As DataRow = table.Rows(0)
            Dim currency As New CurrencyFunctions.Currency
            ' A column is copied only when a writable property of Currency has the same name and
            ' the value is not DBNull. Any other property keeps its default value.
            For Each prop As Reflection.PropertyInfo In GetType(CurrencyFunctions.Currency).GetProperties()
                ' CTypeDynamic converts at run time to the property's type and throws if the
                ' column value cannot be converted, so one bad column fails the whole lookup.
                If prop.CanWrite AndAlso table.Columns.Contains(prop.Name) AndAlso Not IsDBNull(row(prop.Name)) Then prop.SetValue(currency, CTypeDynamic(row(prop.Name), prop.PropertyType))
            Next
            Return currency
        End Function
    End Class

    Friend NotInheritable Class LookupException
        Inherits Exception
        Friend Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Module

''' <summary>Progress of a long import, written to the event log as a percentage and a step.</summary>
Friend Module ProgressReporter
    Friend Sub ReportProgress(percent As Integer, message As String)
        ' The text is the percentage, "% " and then the message. For example, 45 and "Reading
        ' lines" give "45% Reading lines", logged at Information level with event id 65520.
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, percent & "% " & message, 65520, 0, 0)
    End Sub
End Module

Partial Module LineItemFunctions
    Partial Public Class LineItem

        ''' <summary>The values a new line starts with: no unit of sale, tax code 1 and due now.</summary>
        Private Sub setDefaultValuesForConstructors()
            UNIT_OF_SALE = String.Empty
            TAX_CODE = 1
            ' Now() is the local date with its time of day, not midnight.
            DUE_DATE = Now()
        End Sub

        ''' <summary>Drops the cached lines of one document type; the caller holds its lock.</summary>
        Private Shared Sub resetList(documentType As SageDocumentType)
            ' There is no Case Else, so any other document type leaves every cache unchanged. For
            ' each type, the list, the lookup and the loaded flag are cleared together, so the
            ' flag never says loaded while the list is Nothing.
            Select Case documentType
                Case SageDocumentType.INVOICE
                    invoiceLineItems = Nothing
                    invoiceLineItemLookup = Nothing
                    invoiceLineItemsLoaded = False
                Case SageDocumentType.SALES_ORDER
                    salesOrderLineItems = Nothing
                    salesOrderLineItemLookup = Nothing
                    salesOrderLineItemsLoaded = False
                Case SageDocumentType.PURCHASE_ORDER
                    purchaseOrderLineItems = Nothing
                    purchaseOrderLineItemLookup = Nothing
                    purchaseOrderLineItemsLoaded = False
            End Select
        End Sub

        ''' <summary>Reads every line of the document type from the accounts data files.</summary>
        Private Shared Sub loadLineItems(documentType As SageDocumentType, connectionMode As Constants.ConnectionMode)
            ' The read always goes through the data files, using the product code of the current
            ' accounts session.
            loadAllLineItemsByDirectFileAccess(documentType, SageAccountsSession.GetProductCode())
        End Sub

        ''' <summary>The lines of a document, in the order of its item chain.</summary>
        Friend Shared Function loadLineItemsForLedgerDocument(parentDocument As LedgerDocumentFunctions.LedgerDocument, connectionMode As Object) As List(Of LineItem)
            ' The lines come from the data files using the session's product code, whatever
            ' connectionMode holds.
            Return loadLineItemsByDirectFileAccess(parentDocument, SageAccountsSession.GetProductCode())
        End Function

        ''' <summary>The lines of the recurring invoices, by record number.</summary>
        Friend Shared Function loadRecurringInvoiceLineItemsByDirectFileAccess(sageVersion As Integer) As Dictionary(Of Integer, LineItem)
            Dim lines As New Dictionary(Of Integer, LineItem)
            Dim records As List(Of Byte()) = RecordFile.OpenRecords("INVRECIT", Sage50FileLayout.Sage50AccountsDtaFile.INVRECIT, -1, -1)
            ' Record numbers are 1-based while the list is 0-based: the third record, at index 2,
            ' gets record number 3.
            For recordNumber As Integer = 1 To records.Count
                ' Recurring invoice lines have no parent document here, so Nothing is passed along
                ' with the INVOICE type.
                Dim line As LineItem = getLineItemObjectFromDtaRecord(sageVersion, records(recordNumber - 1), Nothing, recordNumber, SageDocumentType.INVOICE)
                ' Records that yield Nothing are left out, so the keys can have gaps. If record 2
                ' is skipped, the keys are 1 and 3. Each record number is used once, so Add never
                ' meets a duplicate key.
                If line IsNot Nothing Then lines.Add(recordNumber, line)
            Next
            ' An empty record list gives an empty dictionary, not Nothing.
            Return lines
        End Function

    End Class
End Module

Partial Module ProductFunctions
    Partial Public Class ProductCode
        ''' <summary>The key column that Database.Fetch looks products up by.</summary>
        Friend Const indx_STOCK_CODE As String = "STOCK_CODE"
    End Class
End Module
