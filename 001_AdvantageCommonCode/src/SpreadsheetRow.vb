' Builds rows of SpreadsheetCell objects with row-level flags for hiding and auto-filtering.
' Shared factories create blank, hidden blank and header rows; header rows pair each header text
' with a style from an optional parallel list.
Imports AdvantageCommonCode
Imports System.Web

<Serializable()> Public Class SpreadsheetRow

#Region " Constructors "

    Public Sub New()
        hidden = False
        autoFilter = False
        autoFilterStartCell = 0
        autoFilterEndCell = -1
        ' The cell list is created here, so the factories can add cells without checking for
        ' Nothing.
        cells = New List(Of SpreadsheetCell)
    End Sub

#End Region 'Constructors

#Region " Properties "

    Public Property row As Integer

    Public Property cells As List(Of SpreadsheetCell)

    Public Property hidden As Boolean

    Public Property autoFilter As Boolean

    Public Property autoFilterStartCell As Integer

    Public Property autoFilterEndCell As Integer

#End Region 'Properties

#Region " Shared Methods "

    ''' <summary>
    ''' For getting blank lines.
    ''' </summary>
    Public Shared Function getBlankRow() As SpreadsheetRow
        Return New SpreadsheetRow
    End Function

    Public Shared Function getHiddenBlankRow() As SpreadsheetRow
        Dim ssRow As New SpreadsheetRow
        ssRow.hidden = True
        Return ssRow
    End Function

    ''' <summary>
    ''' Creates a row with cells.
    ''' </summary>
    Public Shared Function getHeaderRow(ByVal headers As List(Of String), Optional ByVal styles As List(Of String) = Nothing) As SpreadsheetRow
        Dim returnRow As New SpreadsheetRow
        For i As Integer = 0 To headers.Count - 1 ' It was assumed that the amount of styles will equal the amount of headers.
            Dim style As String = ResourceStrings.GetString(852984858)
            ' A style is used only if the list has an entry at this index; with 3 headers and 2
            ' styles, the third header keeps the resource default, and extra styles are ignored.
            If Not styles Is Nothing AndAlso styles.Count > i Then
                style = styles(i)
            End If
            ' This constructor marks value, style and indent as already retrieved, so the cell
            ' never reads them from a document.
            Dim ssCell As New SpreadsheetCell(headers(i), style, 0)
            returnRow.cells.Add(ssCell)
        Next
        Return returnRow
    End Function

#End Region 'Shared Methods

End Class
