' Imports spreadsheet delivery documents from a watch folder and posts them as purchase order
' deliveries. Run builds an instance and calls processDeliveryDocuments, which loads the rights of
' the configured user and then reads each file into _dataTable, the table that every helper query
' reads. Three checks are chained with AndAlso and run in order: suppliers, then products, then
' order lines. Only when all three pass is each row turned into a one-line delivery and posted,
' and the file is archived. Otherwise the file goes to the error folder.
Imports AdvantageCommonCode
Imports ZenneRo.CustomerFunctions
Imports ZenneRo.LineItemFunctions
Imports ZenneRo.ProductFunctions
Imports ZenneRo.PurchaseOrderFunctions

Imports ZenneRo.DralaNixIntegrationService

Public NotInheritable Class PurchaseOrderImporter
    ''' <summary>
    ''' Replaced for each file in turn. The get* helpers and the check functions always read the
    ''' file loaded most recently.
    ''' </summary>
    Private _dataTable As DataTable

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Distinct values of the Code column, so each stock code is looked up once however many rows
    ''' repeat it.
    ''' </summary>
    Private Function getUniqueProducts() As List(Of String)
        Return _dataTable.AsEnumerable().Select(Function(row) row("Code").ToString()).Distinct().ToList()
    End Function

    Private Function getUniqueSuppliers() As List(Of String)
        Return _dataTable.AsEnumerable().Select(Function(row) row("Ord").ToString()).Distinct().ToList()
    End Function

    ''' <summary>
    ''' One group per distinct Ord value. Both allOrdersExist and the delivery loop walk these
    ''' groups.
    ''' </summary>
    Private Function getGroupedRowsByOrderNumber() As IEnumerable(Of IGrouping(Of String, DataRow))
        Return _dataTable.AsEnumerable().GroupBy(Function(row) row("Ord").ToString())
    End Function

    Friend Shared Sub Run()
        Dim processor As New PurchaseOrderImporter
        processor.processDeliveryDocuments()
    End Sub

    Private Sub processDeliveryDocuments()
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Enter", 37580, 0, 0)
        Try
            Dim userEmailAddress As String = Settings.getValue("deliverynote_email")
            Dim userRights As New PurchaseOrderUserRights() With {.emailAddress = userEmailAddress}
            ' Without a matching user, userRightsSet stays false and no file is touched.
            userRights = PurchaseOrderProcessing.LoadUserRights(userRights, Nothing, 0)

            If Not userRights.userRightsSet Then
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "The email address " & userEmailAddress & " is not a valid user within Adv b2b to process documents", 37587, 0, 0)
                Exit Sub
            End If
            ' Files are fetched oldest first, so documents are delivered in the order they
            ' arrived.
            Dim filesToProcess As List(Of String) = FileHelper.getFiles(GetFolderRootPath(WatchFolder.Companies), AdvantageCommonCode.FileHelper.SortType.DateAscending, New List(Of String) From {"test"}, New List(Of String) From {".xlsx"})

            ' An exception anywhere in this loop jumps to the Catch. Later files wait for the next
            ' Run, and the current file is neither archived nor moved.
            For Each file In filesToProcess
                _dataTable = FileHelper.importToDataTable(file)
                ' AndAlso short-circuits, so a failed supplier check skips the product and order
                ' checks and their logging.
                If allSuppliersExsist() AndAlso allProductsExist() AndAlso allOrdersExist() Then
                    For Each grouping In getGroupedRowsByOrderNumber()
                        ' Each row is posted as its own delivery, so one order with three rows
                        ' produces three DeliverPurchaseOrder calls.
                        For Each row In grouping
                            ' The string is converted implicitly to Integer, and a non-numeric Ord
                            ' value throws here.
                            Dim orderNumber As Integer = row("Ord").ToString()
                            Dim order As PurchaseOrder = PurchaseOrderProcessing.LoadPurchaseOrderRecord(orderNumber, 0)
                            If order Is Nothing Then
                                Throw New RecoverableException("There are no orders that match order number in the delivery document. Order Number: " & orderNumber & " Check if ghost warehouse is enabled")
                            End If
                            Dim delivery = getDelivery(row, order, userRights)
                            PurchaseOrderProcessing.DeliverPurchaseOrder(order, delivery, userRights, 0)
                        Next
                    Next
                    MoveToArchive(WatchFolder.Companies, file)
                Else
                    MoveToErrorFolder(WatchFolder.Companies, file)
                End If
            Next
        Catch ex As Exception
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "Excel Delivery Document processing error(s) encountered:" & ex.ToString, 37581, 0, 0)
        End Try
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Exit", 37582, 0, 0)
    End Sub

    ''' <summary>
    ''' Builds a delivery with a single line for one row. Quantities are checked against the order's
    ''' line item for the row's stock code.
    ''' </summary>
    Private Function getDelivery(row As DataRow, order As PurchaseOrder, userRights As PurchaseOrderUserRights) As PoDelivery
        Dim orderDate As DateTime
        Try
            ' If the column is missing or is not a date, the conversion throws and the current
            ' time is used instead.
            orderDate = row("Date Ordered")
        Catch
            orderDate = Now()
        End Try
        Dim delivery As PoDelivery = New PoDelivery(order.id, userRights.emailAddress, userRights.getName, userRights.getInitials, Now, orderDate)

        Dim stockCode As String = row("Code").ToString()
        Dim product As ProductCode = Globals.Database.FindFirstRecord(Of ProductCode)(StringTable.GetString(-54300749), StringTable.GetString(-54310164), stockCode)
        If product Is Nothing Then
            Throw New RecoverableException(StringTable.GetString(-54310179) & stockCode & StringTable.GetString(-54310619))
        End If
        ' First throws if no line has this stock code. allOrdersExist has already checked that a
        ' matching line exists.
        Dim line = order.lineItems.Where(Function(i) i.STOCK_CODE = product.STOCK_CODE).First()
        Dim quantity As Decimal = row("Qty").ToString()
        ' The delivery must not exceed what is outstanding. With 4 delivered and 10 ordered, a
        ' quantity of 6 passes (10) and a quantity of 7 throws (11).
        If line.QTY_DELIVERED + quantity > line.QTY_ORDER Then
            Throw New RecoverableException(String.Format(StringTable.GetString(-54310559), line.STOCK_CODE, quantity, line.QTY_DELIVERED, line.QTY_ORDER))
        End If

        delivery.lines.Add(New PoDeliveryLine(line.ITEM_NUMBER, quantity))
        delivery.supplierGrn = String.Empty
        Return delivery
    End Function

    ''' <summary>
    ''' Checks each distinct Ord value with GetRecord. It stops at the first miss, so only that
    ''' value is logged.
    ''' </summary>
    Private Function allSuppliersExsist() As Boolean
        Dim result = True
        For Each customerCode In getUniqueSuppliers()
            If Globals.Database.GetRecord(NameOf(Customer.CUSTOMER_CODE), customerCode) = False Then
                result = False
                Dim formattedInfo As String = String.Format(("The customer code is not valid"), customerCode)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, formattedInfo, 37583, 0, 0)
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Looks up each distinct stock code the same way getDelivery does. Only the first missing code
    ''' is logged before the loop stops.
    ''' </summary>
    Private Function allProductsExist() As Boolean
        Dim allProductsValid As Boolean = True
        For Each stockCode In getUniqueProducts()
            If Globals.Database.FindFirstRecord(Of ProductCode)(StringTable.GetString(-54300749), StringTable.GetString(-54310164), stockCode) Is Nothing Then
                allProductsValid = False
                Dim formattedInfo As String = String.Format(("Stock code not found"), stockCode)
                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, formattedInfo, 37584, 0, 0)
                Exit For
            End If
        Next
        Return allProductsValid
    End Function

    ''' <summary>
    ''' For each order group, loads the order's line items and confirms that every row's stock code
    ''' has a matching line.
    ''' </summary>
    Private Function allOrdersExist() As Boolean
        Dim allDeliverLinesForOrderAndProductExist As Boolean = True
        For Each grouping In getGroupedRowsByOrderNumber()
            Dim orderNumber As Integer = CInt(grouping.First()("Ord"))
            Dim order As PurchaseOrder = Globals.Database.GetRecord(Of PurchaseOrder)(NameOf(Customer.CUSTOMER_CODE), orderNumber.ToString())
            Dim whereClauses As New List(Of WhereClause) From {New WhereClause(StringTable.GetString(-54311138), orderNumber, WhereClauseComparisonOperator.EQUALS)}
            ' lineItems is replaced from the query here, so the match below uses these freshly
            ' loaded lines.
            order.lineItems = Globals.Database.QueryRecordsWithPaging(Of LineItem)(StringTable.GetString(-54311163), whereClauses, StringTable.GetString(-54311053), StringTable.GetString(-54311067), 0, 0, Nothing).GetItems()
            For Each row In grouping
                Dim stockCode = row("Code").ToString()
                Dim product As ProductCode = Globals.Database.FindFirstRecord(Of ProductCode)(StringTable.GetString(-54300749), StringTable.GetString(-54310164), stockCode)
                If product Is Nothing Then
                    Throw New FatalException(StringTable.GetString(-54311073) & stockCode & StringTable.GetString(-54310998))
                End If
                If order.lineItems.Where(Function(i) i.STOCK_CODE = product.STOCK_CODE).ToList.Count = 0 Then
                    allDeliverLinesForOrderAndProductExist = False
                    Dim errorMessage = String.Format("No line items match stock code in delivery document. OrderNumber:{0}, Stock code:{1},Check if ghost warehouse is enabled in excel document", order.ORDER_NUMBER, stockCode, product.STOCK_CODE)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, errorMessage, 37586, 0, 0)
                    ' Leaves only the row loop. The remaining order groups are still checked and
                    ' can log their own mismatch.
                    Exit For
                End If
            Next
        Next
        Return allDeliverLinesForOrderAndProductExist
    End Function

End Class
