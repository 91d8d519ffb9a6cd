''' <summary>
''' The kind of a reported value: 0 a number, 1 a date, 2 any other text.
''' </summary>
Friend Module ValueClassifier

    Friend Function ClassifyValue(ByVal value As String) As Integer
        If IsNumeric(value) Then Return 0
        If IsDate(value) Then Return 1
        Return 2
    End Function

End Module
