Public Class FrmSelectWorksheet
    Inherits AdvantageControls.FrmAdvantageBaseForm

    Public Sub New()
        SetSelectedWorksheet(Nothing)
        InitializeComponent()
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Stays Nothing after Cancel, so callers should check for OK first.
    ''' </summary>
    Private selectedWorksheetValue As ExcelWorksheet

    ''' <summary>
    '''     Gets the selected worksheet
    ''' </summary>
    Friend Function GetSelectedWorksheet() As ExcelWorksheet
        Return selectedWorksheetValue
    End Function

    ''' <summary>
    '''     Sets the selected worksheet
    ''' </summary>
    Friend Sub SetSelectedWorksheet(worksheet As ExcelWorksheet)
        selectedWorksheetValue = worksheet
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    '''     Method to add the worksheets to the datagridview and select the current selected worksheet
    ''' </summary>
    ''' <param name="worksheets">Dictionary containing the worksheets that needs to be in the datagridview</param>
    Friend Sub LoadWorksheets(worksheets As Dictionary(Of String, ExcelWorksheet))

        ' Style the datagridview
        GridHelpers.StyleGrid(WorksheetGrid, False)

        ' Fill the datagridview with all worksheets
        For Each worksheet In worksheets.Values

            ' Create DataGridViewRow for datagridview
            Dim selectedRow = New DataGridViewRow()
            selectedRow.Cells.Add(GridHelpers.CreateTextCell(worksheet.worksheetName))
            ' Both open paths read the worksheet back from the Tag, not by name.
            selectedRow.Tag = worksheet

            ' Add the row to the datagridview
            WorksheetGrid.Rows.Add(selectedRow)

            ' If the current worksheet is selected, then select it in the datagridview
            If worksheet.isSelected Then
                selectedRow.Selected = True
            End If
        Next

        ' Focus the open button so Enter opens the highlighted worksheet instead of moving down
        ' the grid.
        ActiveControl = SelectButton
    End Sub

    ''' <summary>
    '''     Method to call when the user presses the Open button
    ''' </summary>
    Private Sub SelectButton_Click(sender As Object, e As EventArgs) Handles SelectButton.Click
        ' MultiSelect is off, so at most one row is selected; with none selected the click does
        ' nothing and the dialog stays open.
        If WorksheetGrid.SelectedRows.Count = 1 Then
            ' The row Tag always holds the ExcelWorksheet stored by LoadWorksheets, so the cast
            ' cannot fail for rows added there.
            HandleTableSelection(DirectCast(WorksheetGrid.SelectedRows(0).Tag, ExcelWorksheet))
        End If
    End Sub

    ''' <summary>
    '''     Method to call when the user double clicks a worksheet
    ''' </summary>
    Private Sub WorksheetGrid_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) _
        Handles WorksheetGrid.CellMouseDoubleClick

        ' A negative index means the header was double-clicked, which has no worksheet behind it.
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            HandleTableSelection(DirectCast(WorksheetGrid.Rows(e.RowIndex).Tag, ExcelWorksheet))
        End If
    End Sub

    ''' <summary>
    '''     Method to handle the worksheet selection
    ''' </summary>
    ''' <param name="worksheet">Worksheet that the user wants to open</param>
    Private Sub HandleTableSelection(worksheet As ExcelWorksheet)

        ' Set the selected worksheet
        SetSelectedWorksheet(worksheet)

        ' Set the dialog result as ok, the calling form will continue as soon as this form is closed
        DialogResult = DialogResult.OK

        ' Close this form
        Close()
    End Sub

#End Region

End Class
