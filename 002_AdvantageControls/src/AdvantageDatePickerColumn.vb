' Builds custom DataGridView columns through shared factory methods that create a column, set its
' header, tooltip and fill weight, and append it to the grid passed in. The combo box factory
' hands the new column to a caller-supplied delegate so the caller can fill its list. The date
' picker column uses a CalendarCell as its cell template.
Imports System.Windows.Forms

Public Class AdvantageDataGridViewComboBoxColumn
    Inherits DataGridViewComboBoxColumn

    Public Shared Sub createAdvDgvComboBoxColumn(ByRef dgvToAddTo As System.Windows.Forms.DataGridView, ByRef populateListMethod As PopulateListMethodDelegate, headerText As String, _
        toolTipText As String, fillWeight As Integer)

        Dim tempColumn = New AdvantageDataGridViewComboBoxColumn
        ' The cell template is swapped before the delegate runs, so whatever the delegate
        ' configures applies to this cell type.
        tempColumn.CellTemplate = New DataGridViewComboBoxCellExtended()
        tempColumn.HeaderText = headerText

        ' The column is not in the grid yet, so the delegate fills the list before the grid ever
        ' shows it.
        populateListMethod(tempColumn)

        tempColumn.FillWeight = fillWeight
        tempColumn.ToolTipText = toolTipText
        tempColumn.DefaultCellStyle.BackColor = Color.White

        ' The column is added last, so it joins the grid fully configured.
        dgvToAddTo.Columns.Add(tempColumn)
    End Sub

    Public Delegate Sub PopulateListMethodDelegate(ByVal col As AdvantageDataGridViewComboBoxColumn)
End Class


Public Class AdvantageDatePickerColumn
    Inherits DataGridViewColumn


    Public Sub New(showNullCheckbox As Boolean, theColumnIndex As Integer)
        ' The base column is given a CalendarCell template that carries the null-checkbox flag and
        ' column index.
        MyBase.New(New CalendarCell(showNullCheckbox, theColumnIndex))
    End Sub

    Public Overrides Property CellTemplate() As DataGridViewCell
        Get
            Return MyBase.CellTemplate
        End Get
        Set(value As DataGridViewCell)
            ' Nothing passes this check. For any other value, its runtime type must be assignable
            ' from CalendarCell, otherwise an InvalidCastException is raised before the base
            ' template changes.
            If value IsNot Nothing AndAlso Not value.[GetType]().IsAssignableFrom(GetType(CalendarCell)) Then
                Throw New InvalidCastException("Must be a CalendarCell")
            End If
            MyBase.CellTemplate = value
        End Set
    End Property

    Public Shared Sub createDatePickerColumn(ByRef dgvToAddTo As System.Windows.Forms.DataGridView, headerText As String, toolTipText As String, _
        fillWeight As Integer, showNullCheckBox As Boolean, theColumnIndex As Integer)

        Dim tempColumn = New AdvantageDatePickerColumn(showNullCheckBox, theColumnIndex)


        tempColumn.HeaderText = headerText
        tempColumn.FillWeight = fillWeight
        tempColumn.ToolTipText = toolTipText
        dgvToAddTo.Columns.Add(tempColumn)


    End Sub


End Class
