''' <summary>
''' A date picker that can hold no date: DateTime.MinValue stands for "no date" and shows as blank.
''' </summary>
Public Class NullDatePicker
    Inherits DateTimePicker

    ''' <summary>
    ''' Kept apart from MyBase.Value, which cannot hold a date below MinDate; while True the getter
    ''' reports DateTime.MinValue.
    ''' </summary>
    Private isNull As Boolean
    Private shownFormat As DateTimePickerFormat = DateTimePickerFormat.Short
    Private shownCustomFormat As String

    Public Shadows Property Value As DateTime
        Get
            If isNull Then Return DateTime.MinValue
            Return MyBase.Value
        End Get
        Set(value As DateTime)
            If value < MinDate Then
                If Not isNull Then
                    isNull = True
                    shownFormat = MyBase.Format
                    shownCustomFormat = MyBase.CustomFormat
                    ' Saves the shown format, then blanks the text with a one-space custom format;
                    ' MyBase.Value keeps its old date.
                    MyBase.Format = DateTimePickerFormat.Custom
                    MyBase.CustomFormat = " "
                    ' Raised by hand, because the base value does not change here.
                    OnValueChanged(EventArgs.Empty)
                End If
            Else
                If isNull Then
                    isNull = False
                    MyBase.Format = shownFormat
                    MyBase.CustomFormat = shownCustomFormat
                End If
                MyBase.Value = value
            End If
        End Set
    End Property

    Protected Overrides Sub OnCloseUp(eventargs As EventArgs)
        ' A date picked while blank goes through the setter, which clears isNull and restores the
        ' saved format.
        If isNull Then Value = MyBase.Value
        MyBase.OnCloseUp(eventargs)
    End Sub
End Class
