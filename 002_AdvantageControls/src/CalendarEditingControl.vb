''' <summary>
''' Lets the null-capable date picker act as the in-cell editor of a DataGridView by implementing
''' IDataGridViewEditingControl. The grid assigns the owning grid and row index, applies the cell
''' style, and reads the value back as text. Every value change sets the changed flag and marks the
''' grid's current cell dirty, so the grid knows to commit. DateTime.MinValue is treated as an empty
''' date and shows as blank text.
''' </summary>
Friend NotInheritable Class CalendarEditingControl
    Inherits AdvantageControls.NullDatePicker
    Implements IDataGridViewEditingControl

    Private dataGridViewControl As DataGridView
    Private valueIsChanged As Boolean
    Private rowIndexNum As Integer

    Public Sub New()
        valueIsChanged = False
        Format = DateTimePickerFormat.Custom
        CustomFormat = ""
        ' With ShowUpDown off, the control shows a drop-down calendar instead of spin buttons.
        ShowUpDown = False
    End Sub

    Public Property EditingControlFormattedValue() As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            ' An empty format string makes DateTime use its general format, the same as ToString()
            ' with no argument.
            Return Value.ToString("")
        End Get
        Set(ByVal value As Object)
            ' Only strings are applied; other values are ignored. DateTime.Parse follows the
            ' current culture and throws on text it cannot parse.
            If TypeOf value Is String Then
                Me.Value = DateTime.Parse(CStr(value))
            End If
        End Set
    End Property

    Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
        ' MinValue counts as no date, so the grid receives blank text instead of the minimum date.
        If Value = DateTime.MinValue Then
            Return String.Empty
        Else
            Return Value.ToString("")
        End If
    End Function

    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        Me.Font = dataGridViewCellStyle.Font
        ' The font goes on the control, while the colours go on the drop-down calendar.
        CalendarForeColor = dataGridViewCellStyle.ForeColor
        CalendarMonthBackground = dataGridViewCellStyle.BackColor
    End Sub

    Public Property EditingControlRowIndex() As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex
        Get
            Return rowIndexNum
        End Get
        Set(ByVal value As Integer)
            rowIndexNum = value
        End Set
    End Property

    Public Function EditingControlWantsInputKey(ByVal key As Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
        ' Masking with KeyCode removes modifier bits, so Shift+Left still matches Left. These
        ' navigation keys stay with the picker; all other keys go to the grid, whatever
        ' dataGridViewWantsInputKey says.
        Select Case key And Keys.KeyCode
            Case Keys.PageUp, Keys.PageDown, Keys.End, Keys.Home, Keys.Left, Keys.Up, Keys.Right, Keys.Down
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Nothing needs preparing, and selectAll is ignored.
    ''' </summary>
    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            ' False tells the grid not to move or resize the control after a value change.
            Return False
        End Get
    End Property

    Public Property EditingControlDataGridView() As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView
        Get
            Return dataGridViewControl
        End Get
        Set(ByVal value As DataGridView)
            dataGridViewControl = value
        End Set
    End Property

    Public Property EditingControlValueChanged() As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return valueIsChanged
        End Get
        Set(ByVal value As Boolean)
            ' The grid resets this flag after it commits or cancels an edit.
            valueIsChanged = value
        End Set
    End Property

    Private ReadOnly Property EditingPanelCursor() As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            ' The editing panel uses the picker's own cursor.
            Return MyBase.Cursor
        End Get
    End Property

    Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)
        ' The flag is set before the grid is notified, so a commit triggered by that notification
        ' sees the change. This requires EditingControlDataGridView to be assigned first.
        valueIsChanged = True
        EditingControlDataGridView.NotifyCurrentCellDirty(True)
        ' ValueChanged is raised for other listeners only after the grid has been told about the
        ' change.
        MyBase.OnValueChanged(eventargs)
    End Sub
End Class
