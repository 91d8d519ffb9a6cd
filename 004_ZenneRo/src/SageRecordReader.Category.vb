' Builds a category with a trimmed name and a LOW to HIGH pair parsed from two eight-character
' text fields, where blank text becomes 0.
Imports Sage50FileLayout

Partial Module SageRecordReader

    Friend Function ParseCategory(_data As Byte()) As CategoryFunctions.Category

        Dim _category As New CategoryFunctions.Category

        Dim sHigh As String = ReadCp1252String(_data, 70, 8).Trim

        If sHigh = String.Empty Then
            _category.HIGH = 0
        Else
            ' Convert.ToInt32 throws FormatException for non-numeric text and OverflowException
            ' beyond Int32; "  4000" trims to 4000.
            _category.HIGH = Convert.ToInt32(sHigh)
        End If

        Dim sLow As String = ReadCp1252String(_data, 61, 8).Trim

        If sLow = String.Empty Then
            _category.LOW = 0
        Else
            _category.LOW = Convert.ToInt32(sLow)
        End If

        _category.NAME = ReadCp1252String(_data, 0, 60).Trim

        Return _category

    End Function

End Module
