' Shared helpers that build a configured DataGridView column and append it to the given grid's
' Columns collection. The currency and decimal builders differ only in their default format
' string, "C2" or "F2", and both apply one alignment to the header and the cells, right-aligned by
' default. The button builder shows one caption on every button.
Imports System.Windows.Forms

Public Class DataGridViewHelper

    ''' <summary>
    ''' FillWeight only sets width while the column's AutoSizeMode is Fill, and MaxInputLength caps
    ''' how many characters a user can type into a cell.
    ''' </summary>
    Public Shared Sub createTextBoxColumn(ByRef dgvToAddTo As DataGridView, ByVal headerText As String, ByVal toolTipText As String, ByVal fillWeight As Integer, ByVal maxInputLength As Integer)
        Dim toAdd = New DataGridViewTextBoxColumn
        toAdd.HeaderText = headerText
        toAdd.FillWeight = fillWeight
        toAdd.ToolTipText = toolTipText
        toAdd.MaxInputLength = maxInputLength

        dgvToAddTo.Columns.Add(toAdd)

    End Sub

    ''' <summary>
    ''' The format changes display only: with "C2", a numeric value of 1234.5 shows as a culture
    ''' currency amount with two decimals, while the stored value stays 1234.5.
    ''' </summary>
    Public Shared Sub createCurrencyTextBoxColumn(ByRef dgvToAddTo As DataGridView, ByVal headerText As String, ByVal toolTipText As String, ByVal fillWeight As Integer, ByVal maxInputLength As Integer, Optional ByVal format As String = "C2", Optional ByVal alignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleRight)
        Dim toAdd = New DataGridViewTextBoxColumn
        toAdd.HeaderText = headerText
        toAdd.FillWeight = fillWeight
        toAdd.ToolTipText = toolTipText
        toAdd.MaxInputLength = maxInputLength
        toAdd.DefaultCellStyle.Format = format
        toAdd.HeaderCell.Style.Alignment = alignment
        toAdd.DefaultCellStyle.Alignment = alignment

        dgvToAddTo.Columns.Add(toAdd)

    End Sub

    Public Shared Sub createDecimalTextBoxColumn(ByRef dgvToAddTo As DataGridView, ByVal headerText As String, ByVal toolTipText As String, ByVal fillWeight As Integer, ByVal maxInputLength As Integer, Optional ByVal format As String = "F2", Optional ByVal alignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleRight)
        Dim toAdd = New DataGridViewTextBoxColumn
        toAdd.HeaderText = headerText
        toAdd.FillWeight = fillWeight
        toAdd.ToolTipText = toolTipText
        toAdd.MaxInputLength = maxInputLength
        toAdd.DefaultCellStyle.Format = format
        toAdd.HeaderCell.Style.Alignment = alignment
        toAdd.DefaultCellStyle.Alignment = alignment

        dgvToAddTo.Columns.Add(toAdd)

    End Sub

    Public Shared Sub createButtonColumn(ByRef dgvToAddTo As DataGridView, ByVal headerText As String, ByVal toolTipText As String, ByVal fillWeight As Integer)
        Dim toAdd = New DataGridViewButtonColumn
        toAdd.HeaderText = headerText
        toAdd.FillWeight = fillWeight
        ' The toolTipText argument becomes the button caption, not a tooltip, and
        ' UseColumnTextForButtonValue shows it on every row's button.
        toAdd.Text = toolTipText
        toAdd.UseColumnTextForButtonValue = True

        dgvToAddTo.Columns.Add(toAdd)

    End Sub

End Class
