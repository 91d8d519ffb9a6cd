''' <summary>
''' Carries spreadsheet column lists split into matched, unmatched mandatory and unmatched optional
''' groups, plus one text line; only fullColumnList starts as Nothing.
''' </summary>
Public Class MatchedColumnInformation
    Public Property fullColumnList As List(Of SpreadsheetColumn)
    Public Property matchedColumns As New List(Of SpreadsheetColumn)
    Public Property unmatchedMandatoryColumns As New List(Of SpreadsheetColumn)
    Public Property unmatchedOptionalColumns As New List(Of SpreadsheetColumn)
    Public Property infoLine As String
End Class
