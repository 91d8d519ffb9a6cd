''' <summary>
''' One column an import expects: its type, the default heading, the settings parameter that may
''' override that heading and whether it is mandatory. ExcelWorksheet.matchColumnsToHeadings fills in
''' where it was found.
''' </summary>
<Serializable()> Public Class SpreadsheetColumn

    Public Sub New(columnType As SpreadsheetImportFields, defaultHeading As String, settingsParameterName As String, isMandatory As Boolean)
        Me.columnType = columnType
        Me.settingsParameterName = settingsParameterName
        Me.defaultHeading = defaultHeading
        isColumnMandatory = isMandatory
    End Sub

    Public Property columnType As SpreadsheetImportFields
    Public Property settingsParameterName As String
    Public Property defaultHeading As String
    Public Property isColumnMandatory As Boolean
    Public Property isColumnMatched As Boolean
    Public Property columnIndex As Integer
    ''' <summary>Zero or less means no limit.</summary>
    Public Property maximumLength As Integer
    Public Property duplicateColumnHeadingsFound As Boolean
End Class
