''' <summary>
''' A data grid view combo box cell with a built-in autocomplete function
''' </summary>
Public Class DataGridViewComboBoxCellExtended
    Inherits DataGridViewComboBoxCell

    ''' <summary>
    ''' Creates a new DataGridViewComboBoxCellExtended
    ''' </summary>
    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes the editing control and makes it have Dropdown, autocompletesource = item list, and autocompletemode = suggestappend
    ''' </summary>
    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As System.Windows.Forms.DataGridViewCellStyle)
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        ' TryCast makes this a no-op if the grid hosts some other editing control. EditType below
        ' asks for AdvantageDataGridViewDropdown.
        Dim cbo As AdvantageDataGridViewDropdown = TryCast(DataGridView.EditingControl, AdvantageDataGridViewDropdown)
        If cbo IsNot Nothing Then
            ' DropDown style lets the user type, which autocomplete needs. SuggestAppend both
            ' lists the matching items and completes the typed text from the cell's item list.
            cbo.DropDownStyle = ComboBoxStyle.DropDown
            cbo.AutoCompleteSource = AutoCompleteSource.ListItems
            cbo.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        End If
    End Sub

    ''' <summary>
    ''' The type of editing control to use when editing the cell
    ''' </summary>
    Public Overrides ReadOnly Property EditType() As System.Type
        Get
            Return GetType(AdvantageDataGridViewDropdown)
        End Get
    End Property

End Class
