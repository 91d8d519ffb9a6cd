' Builds the rows of a sectioned spreadsheet report and supplies small helpers used around it.
' SpreadsheetSectionBuilder holds the current project, department, nominal code and three decimal
' figures. A caller assigns these and then calls a Build method, which replaces Rows or
' SummaryRows with a new list of SpreadsheetRow objects, so the caller must read that list before
' the next Build call. Heading rows are padded to eight cells, and most summary rows place amount,
' subtotal and total in their last three cells. ValueClassifier sorts a string into 0, 1 or 2,
' WhereClause carries a field, a value and a comparison operator, ReportHeadings keeps a shared
' list of seven column names, and two exception types signal report failures.
Imports AdvantageCommonCode
Imports System.Text

Friend NotInheritable Class ValueClassifier
    ''' <summary>
    ''' Returns 1 when the value equals one of the six strings in the first Case and 2 when it
    ''' equals one of the twelve in the second Case. Any other value falls through with
    ''' classification still 0. If a string appeared in both lists, the first Case would win,
    ''' because Select Case stops at the first match.
    ''' </summary>
    Friend Shared Function ClassifyValue(value As String) As Integer
        Dim classification As Integer = 0
        Select Case value
            Case StringTable.GetString(-54304274), StringTable.GetString(-54296764), StringTable.GetString(-54296655),
                 StringTable.GetString(-54296671), StringTable.GetString(-54296696), StringTable.GetString(-54296698)
                classification = 1
            Case StringTable.GetString(-54296585), StringTable.GetString(-54296616), StringTable.GetString(-54296637),
                 StringTable.GetString(-54297036), StringTable.GetString(-54297064), StringTable.GetString(-54297088),
                 StringTable.GetString(-54296981), StringTable.GetString(-54297000), StringTable.GetString(-54297016),
                 StringTable.GetString(-54296900), StringTable.GetString(-54296916), StringTable.GetString(-54296932)
                classification = 2
        End Select
        Return classification
    End Function
End Class

''' <summary>
''' Holds one filter condition as a field name, a value of any type and a comparison operator. Each
''' of the three has a plain get/set pair, and no check is made on what is stored.
''' </summary>
Friend NotInheritable Class WhereClause
    Private _fieldName As String
    Private _filterValue As Object
    Private _comparisonOperator As ZenneRo.CustomerFunctions.WhereClauseComparisonOperator
    ''' <summary>
    ''' The operator defaults to EQUALS when omitted. The Nothing resets run first and are then
    ''' overwritten by the arguments, so only the arguments decide the final state.
    ''' </summary>
    Friend Sub New(field As String, value As Object, Optional comparisonOperator As ZenneRo.CustomerFunctions.WhereClauseComparisonOperator = ZenneRo.CustomerFunctions.WhereClauseComparisonOperator.EQUALS)
        SetFieldName(Nothing)
        SetFilterValue(Nothing)
        SetComparisonOperator(Nothing)

        SetFieldName(field)
        SetFilterValue(value)
        SetComparisonOperator(comparisonOperator)
    End Sub
    Friend Function GetFieldName() As String
        Return _fieldName
    End Function
    Friend Sub SetFieldName(value As String)
        _fieldName = value
    End Sub
    Friend Function GetFilterValue() As Object
        Return _filterValue
    End Function
    Friend Sub SetFilterValue(value As Object)
        _filterValue = value
    End Sub
    Friend Function GetComparisonOperator() As ZenneRo.CustomerFunctions.WhereClauseComparisonOperator
        Return _comparisonOperator
    End Function
    Friend Sub SetComparisonOperator(value As ZenneRo.CustomerFunctions.WhereClauseComparisonOperator)
        _comparisonOperator = value
    End Sub
End Class

Module ReportHeadings
    ''' <summary>
    ''' A module-level List of seven column titles, built once from StringTable. It is mutable, so
    ''' any code that changes it changes it for every later reader.
    ''' </summary>
    Friend ColumnNames As New List(Of String) From {StringTable.GetString(-54315481), StringTable.GetString(-54309572), StringTable.GetString(-54315520),
                                                    StringTable.GetString(-54315464), StringTable.GetString(-54315423), StringTable.GetString(-54315452),
                                                    StringTable.GetString(-54315353)}

End Module

''' <summary>
''' Keeps the context for one section of the report and turns it into rows. Each Build method fills
''' Rows or SummaryRows from the currently assigned project, department, nominal code and figures,
''' so those must be set before the matching Build call.
''' </summary>
Friend NotInheritable Class SpreadsheetSectionBuilder
    Private _project As ZenneRo.ProjectFunctions.Project
    Private _department As ZenneRo.DepartmentFunctions.DepartmentCode
    Private _nominal As ZenneRo.NominalFunctions.NominalCode
    ''' <summary>
    ''' Each of these is a new empty list after construction. Every Build method assigns a fresh
    ''' list rather than appending, so rows from an earlier call are discarded. AuxiliaryRows is
    ''' only created here and is never filled by this class.
    ''' </summary>
    Friend Rows As List(Of SpreadsheetRow)
    Friend AuxiliaryRows As List(Of SpreadsheetRow)
    Friend SummaryRows As List(Of SpreadsheetRow)
    ''' <summary>
    ''' These three figures feed every summary row. They are not computed here, so a caller must set
    ''' them before each summary Build call.
    ''' </summary>
    Private _amount As Decimal
    Private _subtotal As Decimal
    Private _total As Decimal
    Friend Sub New()
        SetProject(Nothing)
        SetDepartment(Nothing)
        SetNominal(Nothing)
        Me.Rows = Nothing
        Me.AuxiliaryRows = Nothing
        Me.SummaryRows = Nothing
        ' In Visual Basic, Nothing passed as a Decimal is 0D, so the three figures start at zero.
        SetAmount(Nothing)
        SetSubtotal(Nothing)
        SetTotal(Nothing)

        Rows = New List(Of SpreadsheetRow)
        AuxiliaryRows = New List(Of SpreadsheetRow)
        SummaryRows = New List(Of SpreadsheetRow)
    End Sub

    Friend Function GetProject() As ZenneRo.ProjectFunctions.Project
        Return _project
    End Function
    Friend Sub SetProject(value As ZenneRo.ProjectFunctions.Project)
        _project = value
    End Sub
    Friend Function GetDepartment() As ZenneRo.DepartmentFunctions.DepartmentCode
        Return _department
    End Function
    Friend Sub SetDepartment(value As ZenneRo.DepartmentFunctions.DepartmentCode)
        _department = value
    End Sub
    Friend Function GetNominal() As ZenneRo.NominalFunctions.NominalCode
        Return _nominal
    End Function
    Friend Sub SetNominal(value As ZenneRo.NominalFunctions.NominalCode)
        _nominal = value
    End Sub
    Friend Function GetAmount() As Decimal
        Return _amount
    End Function
    Friend Sub SetAmount(value As Decimal)
        _amount = value
    End Sub
    Friend Function GetSubtotal() As Decimal
        Return _subtotal
    End Function
    Friend Sub SetSubtotal(value As Decimal)
        _subtotal = value
    End Sub
    Friend Function GetTotal() As Decimal
        Return _total
    End Function
    Friend Sub SetTotal(value As Decimal)
        _total = value
    End Sub

    ''' <summary>
    ''' The Assign methods just forward to the matching setters.
    ''' </summary>
    Friend Sub AssignProject(project As ZenneRo.ProjectFunctions.Project)
        SetProject(project)
    End Sub
    Friend Sub AssignDepartment(department As ZenneRo.DepartmentFunctions.DepartmentCode)
        SetDepartment(department)
    End Sub
    Friend Sub AssignNominal(nominal As ZenneRo.NominalFunctions.NominalCode)
        SetNominal(nominal)
    End Sub

    ''' <summary>
    ''' Emits a project heading row of eight cells followed by a blank row. GetProject() must be
    ''' set, or the property reads fail on a null reference.
    ''' </summary>
    Friend Sub BuildProjectRows()
        Rows = New List(Of SpreadsheetRow)
        Dim projectHeadingRow As New SpreadsheetRow
        Dim projectRef As String = GetProject().Reference
        Dim projectName As String = GetProject().Name

        ' The Visual Basic string = operator treats Nothing as equal to String.Empty, so a missing
        ' reference also shows "No Project". For example, a reference of "" gives the cells
        ' "Project: No Project" and "No Project".
        If projectRef = String.Empty Then
            projectRef = "No Project"
            projectName = "No Project"
        End If

        projectHeadingRow.cells.Add(New SpreadsheetCell("Project: " & projectRef, StringTable.GetString(-54473566), 0))
        projectHeadingRow.cells.Add(New SpreadsheetCell(projectName, StringTable.GetString(-54473566), 0))
        ' Six empty cells pad the row to eight cells: reference, name, then padding, matching the
        ' width of the other heading rows.
        For i = 1 To 6
            projectHeadingRow.cells.Add(New SpreadsheetCell(String.Empty, StringTable.GetString(-54473566), 0))
        Next
        Rows.Add(projectHeadingRow)
        Rows.Add(SpreadsheetRow.getBlankRow())
    End Sub

    ''' <summary>
    ''' Emits a department row, an optional column header row and a blank row. Unlike the project
    ''' case, a missing department is detected by a null check, not by an empty reference.
    ''' </summary>
    Friend Sub BuildDepartmentRows(options As ReportOptions)
        Rows = New List(Of SpreadsheetRow)
        Dim currentRow1 As New SpreadsheetRow
        ' These defaults are used when no department is assigned. In that case the last cell shows
        ' "MISC" without the "Dept Reference: " prefix that an assigned department gets.
        Dim department1 As String = "No Department"
        Dim deptRef1 As String = "MISC"
        If GetDepartment() IsNot Nothing Then
            department1 = GetDepartment().NAME
            deptRef1 = "Dept Reference: " & GetDepartment().DEPT_REF
        End If
        ' The name goes in the first cell and the reference in the eighth, with six empty cells
        ' between them.
        currentRow1.cells.Add(New SpreadsheetCell(department1, StringTable.GetString(-54473566), 0))
        For i = 1 To 6
            currentRow1.cells.Add(New SpreadsheetCell(String.Empty, StringTable.GetString(-54473566), 0))
        Next
        currentRow1.cells.Add(New SpreadsheetCell(deptRef1, StringTable.GetString(-54473566), 0))
        Rows.Add(currentRow1)

        ' The column header row is added only when omitColumnHeaderRow() is false. When columnLayout()
        ' is 0 the fixed item columns are used, and any other value uses the transaction columns.
        If Not options.omitColumnHeaderRow() Then
            If options.columnLayout() = 0 Then
                Rows.Add(SpreadsheetRow.getHeaderRow(New List(Of String) From {"Fixed Item", "Item Notes", "Date Purchased", "Date Disposed", "Qty"}, Nothing))
            Else
                Rows.Add(SpreadsheetRow.getHeaderRow(New List(Of String) From {"Trans No.", String.Empty, "Date Authorised", "Account"}, Nothing))
            End If
        End If

        Rows.Add(SpreadsheetRow.getBlankRow())
    End Sub
    ''' <summary>
    ''' Emits only a single eight-cell heading row, whose text comes from the chart data for the
    ''' given category. No blank row follows, unlike the other heading builders.
    ''' </summary>
    Friend Sub BuildCategoryRows(alphs As ZenneRo.ChartOfAccountsFunctions.ChartData, category As ZenneRo.Constants.NominalCategory)
        Rows = New List(Of SpreadsheetRow)
        Dim headingRow As New SpreadsheetRow
        headingRow.cells.Add(New SpreadsheetCell(alphs.getHeadingForNominalCategory(category), StringTable.GetString(-54473566), 0))
        For i = 1 To 7
            headingRow.cells.Add(New SpreadsheetCell(String.Empty, StringTable.GetString(-54473566), 0))
        Next
        Rows.Add(headingRow)
    End Sub
    ''' <summary>
    ''' Emits an account heading row, a blank row and a header row. GetNominal() must be assigned
    ''' first.
    ''' </summary>
    Friend Sub BuildNominalRows()
        Rows = New List(Of SpreadsheetRow)
        Dim row1 As New SpreadsheetRow
        row1.cells.Add(New SpreadsheetCell("Account: " & GetNominal().ACCOUNT_REF, StringTable.GetString(-54473566), 0))
        row1.cells.Add(New SpreadsheetCell(GetNominal().NAME, StringTable.GetString(-54473566), 0))
        For i = 1 To 6
            row1.cells.Add(New SpreadsheetCell(String.Empty, StringTable.GetString(-54473566), 0))
        Next
        Rows.Add(row1)
        Rows.Add(SpreadsheetRow.getBlankRow())
        ' Both lists passed to getHeaderRow have thirteen entries, and they pair up by position.
        ' Only the last four positions of the second list carry "Nominal", while the first nine
        ' are empty.
        Rows.Add(
        SpreadsheetRow.getHeaderRow(
            New List(Of String) From {
                StringTable.GetString(-54040159), StringTable.GetString(-54352734), StringTable.GetString(-54418932), StringTable.GetString(-54300763),
                StringTable.GetString(-54384890), StringTable.GetString(-54040166), StringTable.GetString(-54040177),
                StringTable.GetString(-54040080), StringTable.GetString(-54040083), StringTable.GetString(-54418823), StringTable.GetString(-54040099),
                StringTable.GetString(-54040119), StringTable.GetString(-54040238)
             },
            New List(Of String) From {String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty,
                                    String.Empty, "Nominal", "Nominal", "Nominal", "Nominal"}
         )
        )
    End Sub

    ''' <summary>
    ''' Emits a "Net:" row and a blank row. With isSale set, the row has eleven cells (one lead
    ''' cell, six padding cells, the label and three figures). Without it, the row has five cells,
    ''' so the label and figures move left to match a narrower layout.
    ''' </summary>
    Friend Sub BuildSummaryRows(isSale As Boolean)
        SummaryRows = New List(Of SpreadsheetRow)
        Dim netRow As New SpreadsheetRow
        netRow.cells.Add(New SpreadsheetCell)
        If isSale Then
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
        End If
        netRow.cells.Add(New SpreadsheetCell("Net:", StringTable.GetString(-54040549), 0))
        netRow.cells.Add(New SpreadsheetCell(GetAmount(), StringTable.GetString(-54040549), 0))
        netRow.cells.Add(New SpreadsheetCell(GetSubtotal(), StringTable.GetString(-54040549), 0))
        netRow.cells.Add(New SpreadsheetCell(GetTotal(), StringTable.GetString(-54040549), 0))
        SummaryRows.Add(netRow)

        SummaryRows.Add(SpreadsheetRow.getBlankRow())
    End Sub
    ''' <summary>
    ''' Same layout as BuildSummaryRows, but labelled "VAT:". It reads the same three fields, so the
    ''' caller must reset amount, subtotal and total to the VAT figures before calling it.
    ''' </summary>
    Friend Sub BuildSecondarySummaryRows(isSale As Boolean)
        SummaryRows = New List(Of SpreadsheetRow)
        Dim netRow As New SpreadsheetRow
        netRow.cells.Add(New SpreadsheetCell)
        If isSale Then
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
        End If
        netRow.cells.Add(New SpreadsheetCell("VAT:", StringTable.GetString(-54040549), 0))
        netRow.cells.Add(New SpreadsheetCell(GetAmount(), StringTable.GetString(-54040549), 0))
        netRow.cells.Add(New SpreadsheetCell(GetSubtotal(), StringTable.GetString(-54040549), 0))
        netRow.cells.Add(New SpreadsheetCell(GetTotal(), StringTable.GetString(-54040549), 0))
        SummaryRows.Add(netRow)

        SummaryRows.Add(SpreadsheetRow.getBlankRow())
    End Sub
    ''' <summary>
    ''' Same layout again with the label "Gross:". Like the other two summary builders, it replaces
    ''' SummaryRows, so only the most recently built summary survives.
    ''' </summary>
    Friend Sub BuildTertiarySummaryRows(isSale As Boolean)
        SummaryRows = New List(Of SpreadsheetRow)
        Dim netRow As New SpreadsheetRow
        netRow.cells.Add(New SpreadsheetCell)
        If isSale Then
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
            netRow.cells.Add(New SpreadsheetCell)
        End If
        netRow.cells.Add(New SpreadsheetCell("Gross:", StringTable.GetString(-54040549), 0))
        netRow.cells.Add(New SpreadsheetCell(GetAmount(), StringTable.GetString(-54040549), 0))
        netRow.cells.Add(New SpreadsheetCell(GetSubtotal(), StringTable.GetString(-54040549), 0))
        netRow.cells.Add(New SpreadsheetCell(GetTotal(), StringTable.GetString(-54040549), 0))
        SummaryRows.Add(netRow)

        SummaryRows.Add(SpreadsheetRow.getBlankRow())
    End Sub
    ''' <summary>
    ''' Emits a four-cell row with the total alone in the fourth cell, then a blank row. Amount and
    ''' subtotal are not shown.
    ''' </summary>
    Friend Sub BuildTotalRow()
        SummaryRows = New List(Of SpreadsheetRow)
        Dim netRow As New SpreadsheetRow
        netRow.cells.Add(New SpreadsheetCell)
        netRow.cells.Add(New SpreadsheetCell)
        netRow.cells.Add(New SpreadsheetCell)
        netRow.cells.Add(New SpreadsheetCell(GetTotal(), StringTable.GetString(-54040487), 0))
        SummaryRows.Add(netRow)
        SummaryRows.Add(SpreadsheetRow.getBlankRow())
    End Sub
    ''' <summary>
    ''' Builds an eleven-cell row: seven empty cells, the label "Net", then amount, subtotal and
    ''' total. Unlike the other summary rows, a zero figure is shown as an empty cell.
    ''' </summary>
    Friend Sub BuildFullSummaryRow()
        SummaryRows = New List(Of SpreadsheetRow)
        Dim row As New SpreadsheetRow
        row.cells.Add(New SpreadsheetCell)
        row.cells.Add(New SpreadsheetCell)
        row.cells.Add(New SpreadsheetCell)
        row.cells.Add(New SpreadsheetCell)
        row.cells.Add(New SpreadsheetCell)
        row.cells.Add(New SpreadsheetCell)
        row.cells.Add(New SpreadsheetCell)
        row.cells.Add(New SpreadsheetCell("Net", StringTable.GetString(-54040549), 0))
        ' For example, amount 0, subtotal 12.50 and total 12.50 produce the cells "", 12.50 and
        ' 12.50.
        If GetAmount() <> 0 Then
            row.cells.Add(New SpreadsheetCell(GetAmount(), StringTable.GetString(-54040549), 0))
        Else
            row.cells.Add(New SpreadsheetCell(String.Empty, StringTable.GetString(-54040549), 0))
        End If
        If GetSubtotal() <> 0 Then
            row.cells.Add(New SpreadsheetCell(GetSubtotal(), StringTable.GetString(-54040549), 0))
        Else
            row.cells.Add(New SpreadsheetCell(String.Empty, StringTable.GetString(-54040549), 0))
        End If
        If GetTotal() <> 0 Then
            row.cells.Add(New SpreadsheetCell(GetTotal(), StringTable.GetString(-54040549), 0))
        Else
            row.cells.Add(New SpreadsheetCell(String.Empty, StringTable.GetString(-54040549), 0))
        End If
        SummaryRows.Add(row)
        SummaryRows.Add(SpreadsheetRow.getBlankRow())
    End Sub

End Class

''' <summary>
''' Carries only a message and adds no data to the base Exception.
''' </summary>
Public NotInheritable Class ReportGenerationException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

''' <summary>
''' Also carries only a message. Being a separate type lets callers catch data failures apart from
''' generation failures.
''' </summary>
Public NotInheritable Class ReportDataException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
