' Date cell for a DataGridView that edits through CalendarEditingControl and holds DateTime
' values, storing DateTime.MinValue with an empty format when the value is null, DBNull or
' MinValue. The second constructor records, per column index, whether that column's editor shows a
' null check box, and InitializeEditingControl reads that flag when editing starts.
' DetachEditingControl stores MinValue when the edited text is empty.
Imports System.ComponentModel

Public Class CalendarCell
    Inherits DataGridViewTextBoxCell
    ''' <summary>
    ''' Shared by every CalendarCell, so a flag set for a column index applies to all cells at that
    ''' index, in any grid.
    ''' </summary>
    Private Shared showNullchecks() As Boolean = Nothing

    ''' <summary>
    ''' Creates a new CalendarCell
    ''' </summary>
    Public Sub New()
        ' Use the short date format.
        Me.Style.Format = "d"
    End Sub

    ''' <summary>
    ''' Creates a new CalendarCell that allows null values
    ''' </summary>
    Public Sub New(showNullCheckBoxForColumn As Boolean, theColumnIndex As Integer)
        If (theColumnIndex >= 0) Then
            If showNullchecks Is Nothing Then
                ReDim showNullchecks(theColumnIndex)
            Else
                ' Only grows, keeping earlier flags; ReDim to index 3 gives slots 0 to 3.
                If UBound(showNullchecks) < theColumnIndex Then ReDim Preserve showNullchecks(theColumnIndex)
            End If

            showNullchecks(theColumnIndex) = showNullCheckBoxForColumn
        End If

        Me.Style.Format = "d"
    End Sub

    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
        ' Set the value of the editing control to the current cell value.
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        Dim ctl As CalendarEditingControl = DirectCast(DataGridView.EditingControl, CalendarEditingControl)

        If Not IsDBNull(Me.Value) Then ctl.Value = CDate(Me.Value)

        Try
            ' If no flag was recorded for this column, the array is Nothing or too short, so the
            ' exception is caught and the check box is hidden.
            ctl.ShowCheckBox = showNullchecks(ctl.EditingControlDataGridView.CurrentCell.ColumnIndex)
        Catch
            ctl.ShowCheckBox = False
        End Try

    End Sub


    Public Overrides ReadOnly Property EditType() As Type
        Get
            ' Return the type of the editing contol that CalendarCell uses.
            Return GetType(CalendarEditingControl)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType() As Type
        Get
            ' Return the type of the value that CalendarCell contains.
            Return GetType(DateTime)
        End Get
    End Property

    Public Function GetValue() As [Object]
        Return Me.Value
    End Function

    Public Overrides ReadOnly Property DefaultNewRowValue() As Object
        Get
            ' Use the current date and time as the default value.
            Return DateTime.Now
        End Get
    End Property


    ''' <summary>
    ''' Null and DBNull become DateTime.MinValue, and MinValue clears this cell's format; any other
    ''' value restores the short date format "d".
    ''' </summary>
    Protected Overrides Function SetValue(ByVal rowIndex As Integer, ByVal value As Object) As Boolean

        If value Is Nothing OrElse value.GetType() Is GetType(DBNull) Then
            value = DateTime.MinValue
            Me.Style.Format = String.Empty
        ElseIf value.GetType() Is GetType(DateTime) AndAlso value = DateTime.MinValue Then
            Me.Style.Format = String.Empty
        Else
            Me.Style.Format = "d"
        End If

        Return MyBase.SetValue(rowIndex, value)
    End Function


    Public Overrides Function ToString() As String
        Return MyBase.ToString()
    End Function

    Public Overrides Sub DetachEditingControl()

        Dim theCellValue As Object = MyBase.GetValue(Me.RowIndex)

        ' Text cleared during editing is stored as MinValue, which SetValue then shows with an
        ' empty format.
        If Me.EditedFormattedValue = String.Empty Then
            Me.SetValue(Me.RowIndex, DateTime.MinValue)
        End If

        MyBase.DetachEditingControl()
    End Sub


    Public Overrides Function ParseFormattedValue(ByVal formattedValue As Object, ByVal cellStyle As DataGridViewCellStyle, ByVal formattedValueTypeConverter As TypeConverter, ByVal valueTypeConverter As TypeConverter) As Object
        Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
    End Function
End Class
