''' <summary>
''' Collects report writers together with their settings and writes them as worksheets of one new
''' XLSX document. addReport appends a ReportWorksheet delegate and its settings dictionary to two
''' parallel lists. writeReportToExcel pairs them by position, so the two lists must only ever grow
''' together. Each worksheet is named from the EXCEL_TAB_NAME entry in its settings. It is filled
''' with the rows the delegate returns after receiving the document and its settings.
''' </summary>
Public Class BasicReport
    Public Const REPORT_TITLE As String = "reportTitle"
    Public Const REPORT_NUMBER As String = "reportNumber"
    Public Const EXCEL_TAB_NAME As String = "excelTabName"
    Public Const START_MONTH As String = "startMonth"
    Public Const END_MONTH As String = "endMonth"
    Public Const RUN_DATE As String = "runDate"
    Public Const ROUTE As String = "route"
    Public Const FINANCIAL_YEAR As String = "financialYear"
    Public Const DEPARTMENT As String = "department"
    Public Const RESTRICT_TO_PURCHASE_NOMINALS As String = "restrictToPurchaseNominals"
    Public Const PURCHASE_NOMINALS As String = "purchaseNominals"

    Private _advantageCommonCodeLibrary As AdvantageCommonCodeLibrary = Nothing
    Private _reportWriters As List(Of ReportWorksheet) = Nothing
    Private _reportSettingsLookups As List(Of Dictionary(Of String, Object)) = Nothing

    Public Sub New(ByRef advantageCommonCodeLibrary As AdvantageCommonCodeLibrary)
        _advantageCommonCodeLibrary = advantageCommonCodeLibrary
        _reportWriters = New List(Of ReportWorksheet)
        _reportSettingsLookups = New List(Of Dictionary(Of String, Object))
    End Sub

    ''' <summary>
    ''' Entries are never removed, so each call adds one more worksheet to every later write.
    ''' </summary>
    Public Sub addReport(ByVal aReportWriterCallbackMethod As ReportWorksheet, ByVal aReportSettingsLookup As Dictionary(Of String, Object))
        _reportWriters.Add(aReportWriterCallbackMethod)
        _reportSettingsLookups.Add(aReportSettingsLookup)
    End Sub

    Public Sub writeReportToExcel()
        Cursor.Current = Cursors.WaitCursor
        Try
            Dim theNewExcelDocument As ExcelDocument = _advantageCommonCodeLibrary.createExcelDocument(ExcelDocumentFileType.XLSX)

            ' Index into _reportSettingsLookups for the current writer, kept in step with the For
            ' Each.
            Dim reportIndex As Integer = 0
            For Each aReportWriter In _reportWriters
                ' A settings dictionary without EXCEL_TAB_NAME throws here and ends the whole run
                ' through the outer general handler.
                Dim excelTabName = CStr(_reportSettingsLookups(reportIndex).Item(EXCEL_TAB_NAME))
                theNewExcelDocument.addWorksheet(excelTabName, 0, 0).spreadsheetRows.AddRange(aReportWriter.Invoke(theNewExcelDocument, _reportSettingsLookups(reportIndex)))
                reportIndex += 1
            Next

            ' A RecoverableException while saving is ignored silently; other save errors show a
            ' message but are not logged.
            Try
                theNewExcelDocument.writeToFile(Nothing)
            Catch ex As RecoverableException
                'Do nothing
            Catch ex As Exception
                Cursor.Current = Cursors.Arrow
                MessageBox.Show("Unable to save Excel Document" & ex.Message, "Error writing Excel document to a file", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        Catch rex As RecoverableException
            ' A RecoverableException with an empty message is swallowed without any message or log
            ' entry.
            If rex.Message <> String.Empty Then
                Cursor.Current = Cursors.Arrow
                MessageBox.Show(rex.Message, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                AppLogger.Log(AppLogger.LogLevel.WARNING, rex.Message, 0, 0, 0)
            End If
        Catch ex As Exception
            Cursor.Current = Cursors.Arrow
            MessageBox.Show("Error converting to a spreadsheet" & vbNewLine & ex.Message, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            AppLogger.Log(AppLogger.LogLevel.ERROR, ex.ToString, 0, 0, 0)
        Finally
            ' Restores the arrow cursor whichever path was taken.
            Cursor.Current = Cursors.Arrow
        End Try
    End Sub
End Class
