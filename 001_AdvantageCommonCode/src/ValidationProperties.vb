Imports OfficeOpenXml.DataValidation

''' <summary>
''' Marked serializable so validation settings can travel through .NET serialization.
''' </summary>
<Serializable()>
Public Class ValidationProperties
    Public Property formula As String = Nothing

    Public Property showErrorMessage As Boolean = False

    ''' <summary>
    ''' Defaults to undefined until a warning style is assigned.
    ''' </summary>
    Public Property errorStyle As ExcelDataValidationWarningStyle = ExcelDataValidationWarningStyle.undefined

    Public Property errorTitle As String = Nothing

    Public Property theError As String = Nothing
End Class
