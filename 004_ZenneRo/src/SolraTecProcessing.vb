' Imports purchase orders from CSV files in the SolraTec watch folder. RunImport creates a fresh
' importer, which checks the configured user's purchase-order rights once. For each file it then
' loads the rows into SolraTecData, confirms that every buyer and stock code exists in the SAH
' tables, groups the rows by ANALYSIS_1 into orders, submits each order as awaiting authorisation
' and archives the file. Files that fail validation or throw go to the error folder. ImportHelpers
' holds a separate record type, filled from an accounts data file by a parser chosen from the
' product code.
Imports System.IO
Imports AdvantageCommonCode
Imports ZenneRo.LedgerDocumentFunctions
Imports ZenneRo.PurchaseOrderFunctions
Imports ZenneRo.LineItemFunctions
Imports ZenneRo.ProductFunctions
Imports ZenneRo.SupplierFunctions

Public NotInheritable Class PurchaseOrderImporter2
  ''' <summary>
  ''' Rows of the file being processed, replaced at the start of each file; the getDistinct and
  ''' getSolraTecOrders helpers all read it, so they only give meaningful results after
  ''' importToDataTable has filled it.
  ''' </summary>
  Private SolraTecData As DataTable

  ''' <summary>
  ''' Instances are created only through RunImport, so each run gets its own SolraTecData.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Distinct uses the default case-sensitive ordinal string comparison, so codes differing only in
  ''' case are looked up separately.
  ''' </summary>
  Private Function getDistinctSupplierCodes() As List(Of String)
    Return SolraTecData.AsEnumerable. ' get all lines
                        Select(Function(c) c.Item(TableColumnNames.ApplicationSpecificProcessing.SolraTecFile.BUYER_ID).ToString). ' get supplier code lines
                        Distinct. ' get distinct list of supplier codes
                        ToList
  End Function

  ''' <summary>
  ''' Reads VENDOR_STOCK_NUMBER, the same column the line loop looks up against STOCK_CODE, so the
  ''' pre-check covers exactly the codes the lines will need.
  ''' </summary>
  Private Function getDistinctProductCodes() As List(Of String)
    Return SolraTecData.AsEnumerable. ' get all lines
                        Select(Function(c) c.Item(TableColumnNames.ProductCodeDetails.VENDOR_STOCK_NUMBER).ToString). ' get product code lines
                        Distinct. ' get distinct list of product codes
                        ToList
  End Function

  ''' <summary>
  ''' Gives one group per distinct ANALYSIS_1 value, in order of first appearance, with rows kept in
  ''' file order; for example rows keyed A, B, A give order A with two lines and then order B with
  ''' one.
  ''' </summary>
  Private Function getSolraTecOrders() As IEnumerable(Of IGrouping(Of String, DataRow))
    Return SolraTecData.AsEnumerable. ' get all lines
                        GroupBy(Function(c) c.Item(TableColumnNames.LedgerDocument.ANALYSIS_1).ToString) ' get orders for each order number
  End Function

  Friend Shared Sub RunImport()
    Dim importer As New PurchaseOrderImporter2
    importer.processSolraTecData()
  End Sub

  ''' <summary>
  ''' Rights are checked once before any file is listed, so a user without rights leaves every file
  ''' untouched in the watch folder for a later run.
  ''' </summary>
  Private Sub processSolraTecData()
    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Processing SolraTec data begun", 37560, 0, 0)

    ' check user rights for current user
    ' check user rights for current user
    Dim emailAddress As String = Settings.getValue(SettingCodes.USER_EMAIL_ADDRESS)
    Dim addLedgerDocumentUserRights As New PurchaseOrderUserRights With {.emailAddress = emailAddress}
    addLedgerDocumentUserRights = PurchaseOrderProcessing.LoadUserRights(addLedgerDocumentUserRights, Nothing, 0)
    If Not addLedgerDocumentUserRights.userRightsSet Then
      EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "User '" & emailAddress & "' is not subscribed to the Special Builds module - PO not generated", 37561, 0, 0)
      Exit Sub
    End If

    Try
      ' Files are requested in DateAscending order, so they are handled one after another in that
      ' order.
      For Each solraTecFilePath In FileHelper.getFiles(DralaNixIntegrationService.GetFolderRootPath(DralaNixIntegrationService.WatchFolder.SolraTec), FileHelper.SortType.DateAscending, New List(Of String) From {"EvtLogWriter"}, New List(Of String) From {".csv"}) ' loop round all files in input folder
        Try
            SolraTecData = FileHelper.importToDataTable(solraTecFilePath)

            ' AndAlso short-circuits, so when any supplier is missing the product check never runs
            ' and missing product codes for that file are not logged on this run.
            If allSupplierCodesInSolraTecFileAreSetupInSAH() AndAlso allProductCodesInSolraTecFileAreSetupInSAH() Then
              For Each solraTecOrder In getSolraTecOrders()
                ' The header comes only from the first row of the group, so BUYER_ID and
                ' NEED_BY_DATE on later rows of the same order do not affect the supplier or the
                ' order's due date.
                Dim newPurchaseOrder As PurchaseOrder = createNewPurchaseOrder(solraTecOrder.First)

                newPurchaseOrder.poVersion = 1
                newPurchaseOrder.raisedByName = addLedgerDocumentUserRights.name
                newPurchaseOrder.raisedByEmailAddress = addLedgerDocumentUserRights.emailAddress
                newPurchaseOrder.awaitingAuthorisationInGroup = addLedgerDocumentUserRights.authorisationGroup
                newPurchaseOrder.poStatus = PurchaseOrder.PurchaseOrderStatuses.AwaitingAuthorisation
                newPurchaseOrder.ORDER_NUMBER = CStr(0)
                newPurchaseOrder.ORDER_NUMBER_AS_INTEGER = 0
                newPurchaseOrder.TAKEN_BY = String.Empty

                For Each solraTecOrderLine In solraTecOrder
                  Dim newPOLineItem As New LineItem(newPurchaseOrder)

                  Dim SolraTecProduct As ProductCode = Globals.Database.FindFirstRecord(Of ProductCode)(TableNames.PRODUCT_CODES, TableColumnNames.ProductCode.STOCK_CODE, solraTecOrderLine.Item(TableColumnNames.ProductCodeDetails.VENDOR_STOCK_NUMBER))
                  ' The file was pre-checked, so this fires only if the product cannot be found on
                  ' this second lookup; the per-file catch then moves the file to the error
                  ' folder.
                  If SolraTecProduct Is Nothing Then Throw New FatalException("Product code " & solraTecOrderLine.Item(TableColumnNames.ProductCodeDetails.VENDOR_STOCK_NUMBER) & " not present in SAH database.")

                  newPOLineItem.STOCK_CODE = SolraTecProduct.STOCK_CODE
                  newPOLineItem.setLineProduct(SolraTecProduct)

                  ' CInt rounds halves to the nearest even number, so a quantity of "2.5" becomes
                  ' 2 and "3.5" becomes 4; text that is not numeric throws.
                  newPOLineItem.QTY_ORDER = CInt(solraTecOrderLine.Item(TableColumnNames.ApplicationSpecificProcessing.SolraTecFile.QUANTITY))
                  ' The round trip through CInt normalises the project number, so "0042" becomes "42".
                  ' Text that is not numeric throws and the file goes to the error folder.
                  newPOLineItem.JOB_REFERENCE = CStr(CInt(solraTecOrderLine.Item(TableColumnNames.ApplicationSpecificProcessing.SolraTecFile.PROJECT_NUMBER)))
                  ' CDate parses text with the current culture's date rules, so NEED_BY_DATE must
                  ' be written in a form that culture accepts.
                  newPOLineItem.DUE_DATE = CDate(solraTecOrderLine(TableColumnNames.ApplicationSpecificProcessing.SolraTecFile.NEED_BY_DATE))
                  ' Called only after stock code, quantity, job reference and due date are set, so
                  ' it sees the line's final values.
                  newPOLineItem.changeInProduct(newPOLineItem.lineProduct, True)

                  newPurchaseOrder.lineItems.Add(newPOLineItem)
                Next

                ' Runs after every line has been added, so the totals cover the whole order before
                ' it is submitted.
                newPurchaseOrder.calculateInvoiceTotals()

                ' Each order is submitted as soon as it is built, before the next group is read.
                PurchaseOrderProcessing.ProcessPurchaseOrder(newPurchaseOrder, addLedgerDocumentUserRights, 0)
              Next

              ' Reached only when every group has been submitted without an exception.
              DralaNixIntegrationService.MoveToArchive(DralaNixIntegrationService.WatchFolder.SolraTec, solraTecFilePath)
            Else
              ' Each missing code has already been logged, and no order from this file has been
              ' created at this point.
              DralaNixIntegrationService.MoveToErrorFolder(DralaNixIntegrationService.WatchFolder.SolraTec, solraTecFilePath)
            End If
        Catch fileEx As Exception
          ' The file leaves the watch folder so its groups are not submitted again on the next
          ' run; orders already submitted from its earlier groups stay submitted.
          EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "ProcessSolraTecData exception: " & fileEx.ToString, 37562, 0, 0)
          DralaNixIntegrationService.MoveToErrorFolder(DralaNixIntegrationService.WatchFolder.SolraTec, solraTecFilePath)
        End Try
      Next

    Catch ex As Exception
      ' Failures outside the per-file handling, such as listing the folder or moving a file to
      ' the error folder, stop every remaining file.
      EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, "ProcessSolraTecData exception: " & ex.ToString, 37562, 0, 0)
    End Try

    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "Processing SolraTec data complete", 37563, 0, 0)
  End Sub

  ''' <summary>
  ''' Looks up the supplier whose ACCOUNT_REF equals the row's BUYER_ID and copies its account
  ''' reference, name and five address lines onto a new order, taking ANALYSIS_1 and the due date
  ''' from the same row. A missing supplier throws FatalException, which the per-file catch turns
  ''' into a move to the error folder.
  ''' </summary>
  Private Function createNewPurchaseOrder(solraTecOrder As DataRow) As PurchaseOrder
    Dim newPurchaseOrder As New PurchaseOrder

    Dim supplierCode As String = solraTecOrder.Item(TableColumnNames.ApplicationSpecificProcessing.SolraTecFile.BUYER_ID).ToString
    Dim supplier As SupplierCode = Globals.Database.FindFirstRecord(Of SupplierCode)(TableNames.SUPPLIER_CODES, TableColumnNames.SupplierCode.ACCOUNT_REF, supplierCode)
    If supplier Is Nothing Then Throw New FatalException("Supplier code " & supplierCode & " not present in SAH database. Processing of SolraTec file aborted.")

    newPurchaseOrder.ACCOUNT_REF = supplier.ACCOUNT_REF
    newPurchaseOrder.NAME = supplier.NAME
    newPurchaseOrder.ADDRESS_1 = supplier.ADDRESS_1
    newPurchaseOrder.ADDRESS_2 = supplier.ADDRESS_2
    newPurchaseOrder.ADDRESS_3 = supplier.ADDRESS_3
    newPurchaseOrder.ADDRESS_4 = supplier.ADDRESS_4
    newPurchaseOrder.ADDRESS_5 = supplier.ADDRESS_5
    newPurchaseOrder.ANALYSIS_1 = solraTecOrder.Item(TableColumnNames.LedgerDocument.ANALYSIS_1).ToString
    newPurchaseOrder.DUE_DATE = CDate(solraTecOrder.Item(TableColumnNames.ApplicationSpecificProcessing.SolraTecFile.NEED_BY_DATE))

    Return newPurchaseOrder
  End Function

  ''' <summary>
  ''' Checks every distinct code instead of stopping at the first miss, so one run logs all the
  ''' missing suppliers in the file.
  ''' </summary>
  Private Function allSupplierCodesInSolraTecFileAreSetupInSAH() As Boolean
    Dim success As Boolean = True
    ' do any suppliers need to be setup?
    For Each SolraTecSupplierCode In getDistinctSupplierCodes()
      If Globals.Database.FindFirstRecord(Of SupplierCode)(TableNames.SUPPLIER_CODES, TableColumnNames.SupplierCode.ACCOUNT_REF, SolraTecSupplierCode) Is Nothing Then
        success = False

        Dim errorMessage As String = String.Format("Supplier code {0} need to be set up. Processing of SolraTec file aborted.", SolraTecSupplierCode)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, errorMessage, 37564, 0, 0)
      End If
    Next

    Return success
  End Function

  ''' <summary>
  ''' Follows the supplier check's pattern, so every missing stock code is logged before the result
  ''' is returned.
  ''' </summary>
  Private Function allProductCodesInSolraTecFileAreSetupInSAH() As Boolean
    Dim success As Boolean = True

    ' do any Products need to be setup?
    For Each SolraTecProductCode In getDistinctProductCodes()
      If Globals.Database.FindFirstRecord(Of ProductCode)(TableNames.PRODUCT_CODES, TableColumnNames.ProductCode.STOCK_CODE, SolraTecProductCode) Is Nothing Then
        Dim errorMessage As String = String.Format("Product code {0} need to be set up. The whole SolraTec file will have to be processed again. Processing aborted.", SolraTecProductCode)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Error, errorMessage, 37565, 0, 0)
        success = False
      End If
    Next

    Return success
  End Function
End Class

''' <summary>
''' Column names of the SolraTec order file and of the cache tables it is checked against.
''' </summary>
Friend NotInheritable Class TableColumnNames
  ''' <summary>
  ''' These constants are passed to DataRow.Item as column names, so the imported table must contain
  ''' columns spelled exactly like this; a missing column throws ArgumentException, and the file
  ''' goes to the error folder.
  ''' </summary>
  Friend NotInheritable Class ApplicationSpecificProcessing
    Friend NotInheritable Class SolraTecFile
      Friend Const BUYER_ID As String = "BUYER_ID"
      Friend Const QUANTITY As String = "QUANTITY"
      Friend Const PROJECT_NUMBER As String = "PROJECT_NUMBER"
      Friend Const NEED_BY_DATE As String = "NEED_BY_DATE"
    End Class
  End Class
  Friend NotInheritable Class ProductCodeDetails
    Friend Const VENDOR_STOCK_NUMBER As String = "VENDOR_STOCK_NUMBER"
  End Class
  Friend NotInheritable Class LedgerDocument
    Friend Const ANALYSIS_1 As String = "ANALYSIS_1"
  End Class
  Friend NotInheritable Class SupplierCode
    Friend Const ACCOUNT_REF As String = "ACCOUNT_REF"
  End Class
  Friend NotInheritable Class ProductCode
    Friend Const STOCK_CODE As String = "STOCK_CODE"
  End Class
End Class

Friend Module TableNames
  ''' <summary>
  ''' Both values are read from StringTable when the module is initialised and stay fixed for the
  ''' life of the process.
  ''' </summary>
  Friend ReadOnly SUPPLIER_CODES As String = StringTable.GetString(-54300881)
  Friend ReadOnly PRODUCT_CODES As String = StringTable.GetString(-54300749)
End Module

Friend Module SettingCodes
  ' The user who processes supplier documents, as for the delivery-note importer.
  Friend Const USER_EMAIL_ADDRESS As String = "deliverynote_email"
End Module

Module ImportHelpers
  Partial Public NotInheritable Class ImportRecord
    Public AccountReference As String
    Public Name As String
    Public Address1 As String
    Public Address2 As String
    Public Address3 As String
    Public Address4 As String
    Public Address5 As String
    Public Analysis1 As String
    Public Analysis2 As String
    Public Analysis3 As String
    Public Analysis4 As String
    Public Analysis5 As String
    Public StockCode As String
    Public JobReference As String
    Public TakenBy As String
    Private currentRow As Integer
    Public RowCount As Integer

    ''' <summary>
    ''' All text fields start as Nothing, and the row position and RowCount start at zero.
    ''' </summary>
    Public Sub New()
      AccountReference = Nothing
      Name = Nothing
      Address1 = Nothing
      Address2 = Nothing
      Address3 = Nothing
      Address4 = Nothing
      Address5 = Nothing
      Analysis1 = Nothing
      Analysis2 = Nothing
      Analysis3 = Nothing
      Analysis4 = Nothing
      Analysis5 = Nothing
      StockCode = Nothing
      JobReference = Nothing
      TakenBy = Nothing
      SetCurrentRow(0)
      RowCount = 0
    End Sub

    ' The record's own address in its data file (the 4-byte value the parsers read at 1476).
    Private recordAddress As Integer

    Friend Sub SetCurrentRow(row As Integer)
      currentRow = row
    End Sub

    ''' <summary>
    ''' GetInvRecurAddress returns whatever value was last passed here, through the shared
    ''' recordAddress field.
    ''' </summary>
    Friend Sub SetRecordNumber(value As Integer)
      recordAddress = value
    End Sub

    Friend Function GetInvRecurAddress() As Integer
      Return recordAddress
    End Function

    ''' <summary>
    ''' Reads every record of the data file with the account-record parser of the data version;
    ''' deleted records, which the parsers reject, are left out.
    ''' </summary>
    Friend Shared Function getSubscribedPriceModuleItems(dataFile As Sage50FileLayout.Sage50AccountsDtaFile) As List(Of ImportRecord)
      Dim items As New List(Of ImportRecord)
      ' The product code selects one parser for every record; a value outside 19 to 31 matches no
      ' Case, so each record is skipped and the returned list is empty.
      Dim productCode As Integer = SageAccountsSession.GetProductCode()
      ' Each element is the raw bytes of one record from the file named by the data file's text
      ' followed by ".DTA".
      For Each data As Byte() In RecordFile.OpenRecords(dataFile.ToString() & ".DTA", dataFile, -1, -1)
        ' Only InvalidRecordException is caught, so a rejected record is skipped and the loop
        ' continues, while any other exception ends the read and reaches the caller.
        Try
          Select Case productCode
            Case 19 : items.Add(LedgerRecordReader.BuildAccountRecord(data))
            Case 20 : items.Add(SageRecordParser.ReadLedgerAccount(data))
            Case 21 : items.Add(SageRecordParser3.ParseContact(data))
            Case 22 : items.Add(RecordParser.ParseContact(data))
            Case 23 : items.Add(SageRecordParser4.ParseLedgerRecord(data))
            Case 24 : items.Add(RecordParsers.ParseContact(data))
            Case 25 : items.Add(SageRecordParser2.ParseLedgerEntry(data))
            Case 26 : items.Add(SageRecordReader.BuildContactRecord(data))
            Case 27 : items.Add(SageRecordMapper.MapCompanyRecord(data))
            Case 28 : items.Add(RecordMapper.ReadContact(data))
            Case 29 : items.Add(RecordLoader.LoadLedgerRecord(data))
            Case 30 : items.Add(SageRecordMapper2.ParseAccount(data))
            Case 31 : items.Add(RecordParser2.ParseContactRecord(data))
          End Select
        Catch ex As InvalidRecordException
        End Try
      Next
      Return items
    End Function
  End Class
End Module
