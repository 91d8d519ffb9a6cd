Imports AdvantageCommonCode
Imports Newtonsoft.Json

''' <summary>
''' Members of the purchase-order processing that its callers use and that none of its pieces holds.
''' </summary>
Partial Module PurchaseOrderProcessing

    ''' <summary>
    ''' Writes the object's JSON to the local table row of the address, with the same statement
    ''' InsertOrUpdateRecord updates an existing row with.
    ''' </summary>
    Private Sub updateSqliteTableFromObjectJson(ByVal emailAddress As String, ByVal o As Object, ByVal cid As Integer)
        Dim params As New List(Of Object) From {JsonConvert.SerializeObject(o, JsonSettings.DefaultOptions), emailAddress}
        Globals.Reporting.ExecuteBatch(StringTable.GetString(-54471727), params, cid, False)
    End Sub

    ''' <summary>The settings, budget or approval object a saved authorisation object's JSON holds.</summary>
    Private Function DeserializeAuthorisationObject(ByVal poaObjectName As String, ByVal poaObjectJson As String, ByVal e As Integer) As Object
        Select Case poaObjectName
            Case "PURCHASE_ORDER_PROCESSING_SYSTEM_SETTINGS"
                Return JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PocSystemSettings)(poaObjectJson, JsonSettings.DefaultOptions)
            Case "PURCHASE_ORDER_PROCESSING_BUDGET"
                Return JsonConvert.DeserializeObject(Of PurchaseOrderFunctions.PocBudget)(poaObjectJson, JsonSettings.DefaultOptions)
            Case Else
                Return JsonConvert.DeserializeObject(poaObjectJson, JsonSettings.DefaultOptions)
        End Select
    End Function

End Module

''' <summary>Rights given to a user who has none stored yet.</summary>
Friend Module EmptyState
    Friend Function GetDefaultUserRights(emailAddress As String) As PurchaseOrderFunctions.PurchaseOrderUserRights
        Return New PurchaseOrderFunctions.PurchaseOrderUserRights With {.emailAddress = emailAddress, .poAccess = PurchaseOrderFunctions.PurchaseOrderAccessLevel.OWN}
    End Function
End Module

Partial Module PurchaseOrderFunctions

    Private Function budgetRows(details As IEnumerable(Of PocBudgetDetail), theReportSettings As Dictionary(Of String, Object)) As List(Of SpreadsheetRow)
        Dim financialYear As Integer = CInt(theReportSettings(StringTable.GetString(-54473258)))
        Dim rows As New List(Of SpreadsheetRow) From {SpreadsheetRow.getHeaderRow(New List(Of String) From {"Nominal", "Budget", "Actual", "Remaining"})}
        For Each detail As PocBudgetDetail In details
            Dim values As BudgetValues = Nothing
            If detail.FinancialYears Is Nothing OrElse Not detail.FinancialYears.TryGetValue(financialYear, values) Then Continue For
            Dim row As New SpreadsheetRow
            row.cells.Add(New SpreadsheetCell(detail.NominalCode))
            row.cells.Add(New SpreadsheetCell(values.YearBudget))
            row.cells.Add(New SpreadsheetCell(values.YearActuals))
            row.cells.Add(New SpreadsheetCell(values.YearBudget - values.YearActuals))
            rows.Add(row)
        Next
        Return rows
    End Function

    Partial Private NotInheritable Class StandardBudgetReport
        ''' <summary>One row per nominal budget: the year's budget, actual and remaining amount.</summary>
        Friend Function getStandardBudgetRows(ByRef reportFile As ExcelDocument, ByVal theReportSettings As Dictionary(Of String, Object)) As List(Of SpreadsheetRow)
            Return budgetRows(If(_budget.standardBudgetList, New Dictionary(Of String, PocBudgetDetail)).Values, theReportSettings)
        End Function
    End Class

    Partial Private NotInheritable Class DepartmentBudgetReport
        ''' <summary>The same rows for the nominal budgets of the department named in the settings.</summary>
        Friend Function getDepartmentBudgetRows(ByRef reportFile As ExcelDocument, ByVal theReportSettings As Dictionary(Of String, Object)) As List(Of SpreadsheetRow)
            Dim departmentRef As String = CStr(theReportSettings(StringTable.GetString(-54473638)))
            Dim details As New List(Of PocBudgetDetail)
            If _budget.advancedBudgetList IsNot Nothing Then
                For Each department In _budget.advancedBudgetList
                    If CStr(department.Key) = departmentRef Then details.AddRange(department.Value.Values)
                Next
            End If
            Return budgetRows(details, theReportSettings)
        End Function
    End Class

End Module

Partial Module BulkInvoicingCommands
    Partial Friend NotInheritable Class InvoiceBatchContext
        Friend Sub SetInvoices(invoices As List(Of SalesInvoiceFunctions.Invoice))
            _invoices = invoices
        End Sub

        ''' <summary>Creates each invoice of the batch in the accounts.</summary>
        Friend Sub CreateBulkInvoices()
            If _invoices Is Nothing Then Return
            For Each invoice As SalesInvoiceFunctions.Invoice In _invoices
                invoice.createInvoice()
            Next
        End Sub
    End Class
End Module
