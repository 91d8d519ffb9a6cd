' Imports day-book rows from the first worksheet of an Excel file, turns each row into a
' DayRecordInvoice through a JSON round trip, and asks each record to create its documents. The
' ids of accepted records are appended to a separator-delimited string that also holds the source
' path and the archive and error folders, and that string is handed to a scheduled task.
' PostDocuments updates ledger documents that are posted or carry an order number, then passes
' their detail ids, in the same delimited layout, to ExportDetailLines, which writes one line per
' detail row. GetUniqueFileName gives every written file a numbered name that does not exist yet.
Imports Newtonsoft.Json

Public NotInheritable Class DayBookImporter

    ''' <summary>
    ''' Lines written out by saveAcceptedDataFiles; when the list is empty, no file is written.
    ''' </summary>
    Friend _outputLines As New List(Of String)
    ''' <summary>
    ''' Cleared at the start of each LoadWorksheet; collects the message of any non-recoverable load
    ''' failure.
    ''' </summary>
    Friend _errors As New List(Of String)
    Private _statusText As String
    Private _rowCount As Integer
    ''' <summary>
    ''' Defaults to an empty string, for which IO.File.Exists returns False, so ImportDayBook logs
    ''' and returns unless this path is set first.
    ''' </summary>
    Friend _sourcePath As String = String.Empty

    ''' <summary>
    ''' Order matters here. PostDocuments treats a document type at index 2 as a purchase order and
    ''' every other type, including types not in the list, as a sales invoice. The same StringTable
    ''' entries also name columns read in ExportDetailLines.
    ''' </summary>
    Friend Shared _documentTypeCodes As New List(Of String) From {StringTable.GetString(-54434845),
                                                                  StringTable.GetString(-54434862),
                                                                  StringTable.GetString(-54434873)}
    ''' <summary>
    ''' Only the file-name part of this prefix survives in ExportDetailLines, where the directory is
    ''' stripped.
    ''' </summary>
    Friend Shared _exportDirectory As String = StringTable.GetString(-54435274)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Loads the file, processes its rows and moves it to the processed location, in that order. A
    ''' failed load yields Nothing, which ProcessWorksheetRows only logs, so the file is still
    ''' moved.
    ''' </summary>
    Friend Sub ImportDayBook()
        Dim targetFile As String = _sourcePath

        If Not IO.File.Exists(targetFile) Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "File " & targetFile & " does not exist. skipping.", 17515, 0, 0)
            Exit Sub
        End If

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54430320) & targetFile & StringTable.GetString(-54430215), 17500, 0, 0)

        Dim worksheet As AdvantageCommonCode.ExcelWorksheet = LoadWorksheet(targetFile)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54430320) & targetFile & StringTable.GetString(-54430241), 17501, 0, 0)

        Me.ProcessWorksheetRows(worksheet, targetFile, DaybookImportWatcher.GetArchiveFolder(), DaybookImportWatcher.GetErrorFolder())

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "DaybookImportExcel.importDaybookImportExcelFile(" & targetFile & ") moving fully processed file.", 17502, 0, 0)
        DaybookImportWatcher.MoveToProcessed(targetFile)

    End Sub

    ''' <summary>
    ''' Returns the first worksheet, or Nothing when loading fails. A RecoverableException is only
    ''' logged; any other exception adds its message to _errors. The document is disposed in
    ''' Finally, after the worksheet reference has been taken from it.
    ''' </summary>
    Friend Function LoadWorksheet(ByVal sourcePath As String) As AdvantageCommonCode.ExcelWorksheet

        _errors.Clear()

        Dim xlDoc As AdvantageCommonCode.ExcelDocument = Nothing
        Dim worksheet As AdvantageCommonCode.ExcelWorksheet = Nothing

        Try
            xlDoc = JsonSettings.commonCodeLibrary.getExcelFileContents(sourcePath, True)
            worksheet = xlDoc.getFirstWorksheet
        Catch rxe As AdvantageCommonCode.RecoverableException
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], "Rejected Excel file due to validation error (recoverable exception).", 17520, 0, 0)
        Catch x As Exception
            _errors.Add(x.Message)

        Finally
            If xlDoc IsNot Nothing Then
                xlDoc.Dispose()
            End If

        End Try

        Return worksheet

    End Function


    Friend Sub ProcessWorksheetRows(ByVal worksheet As AdvantageCommonCode.ExcelWorksheet,
                                    ByVal target As String,
                                    ByVal archiveFolder As String,
                                    ByVal errorFolder As String)

        If worksheet Is Nothing OrElse worksheet.spreadsheetRows Is Nothing Then
            EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54430537), 17503, 0, 0)

        Else
            ' Row 0 is the header, so at least two rows are needed. A header-only sheet produces
            ' no file and no task.
            If worksheet.spreadsheetRows.Count > 1 Then
                ' The string starts as target, archive folder and error folder joined by the
                ' shared separator, and each accepted row appends its day_record_id. For example,
                ' if rows 7 and 9 are accepted, the parts are target, archive, error, 7, 9.
                ' ExportDetailLines reads the same layout, with ids from the fourth part onward.
                Dim extendedTargetName As String = target & StringTable.GetString(-54370969) & archiveFolder & StringTable.GetString(-54370969) & errorFolder

                For i As Integer = 1 To worksheet.spreadsheetRows.Count - 1
                    Dim row As AdvantageCommonCode.SpreadsheetRow = worksheet.spreadsheetRows(i)
                    ' Serialising the header-to-value dictionary and deserialising it as
                    ' DayRecordInvoice lets Json.NET match header names to the record's
                    ' properties. By default, header names that match no property are ignored.
                    Dim rowValues As Dictionary(Of String, Object) = rowToDictionary(worksheet.spreadsheetRows(0), row)
                    Dim rowJson As String = JsonConvert.SerializeObject(rowValues)

                    Dim dayRecord As DayRecordInvoice = JsonConvert.DeserializeObject(Of DayRecordInvoice)(rowJson)

                    ' A rejected row is logged and left out of the id list, and processing
                    ' continues with the next row.
                    If dayRecord.CreateDocuments() Then
                        extendedTargetName &= StringTable.GetString(-54370969) & dayRecord.day_record_id
                    Else
                        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Warning, "DaybookImportExcel.deserializeToTable invalid row " & dayRecord.day_record_id & " in " & target & ".", 17521, 0, 0)
                    End If

                Next

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "DaybookImportExcel.deserializeToTable saving accepted data.", 17506, 0, 0)
                ' The accepted-data file is written to errorFolder before the summary task is
                ' dispatched.
                saveAcceptedDataFiles(target, errorFolder)

                EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, "DaybookImportExcel.deserializeToTable updating summary file.", 17507, 0, 0)
                saveValidatedDaybookRows(extendedTargetName)

            End If
        End If


    End Sub

    ''' <summary>
    ''' Pairs each cell from column index 24 onward with the header cell at the same index; columns
    ''' 0 to 23 are not read. Header names are trimmed, and a Nothing header or value becomes an
    ''' empty string. Dictionary.Add throws ArgumentException on a repeated key, so two header cells
    ''' that trim to the same text, two blank ones included, fail the row. The header row needs at
    ''' least as many cells as the data row.
    ''' </summary>
    Private Function rowToDictionary(ByVal header As AdvantageCommonCode.SpreadsheetRow,
                                  ByVal row As AdvantageCommonCode.SpreadsheetRow) As Dictionary(Of String, Object)

        Dim tempDictionary As New Dictionary(Of String, Object)

        For i = 24 To row.cells.Count - 1
            Dim key As String = If(header.cells(i).cellValue Is Nothing, String.Empty, header.cells(i).cellValue.ToString.Trim)
            Dim value As Object = If(row.cells(i).cellValue Is Nothing, String.Empty, row.cells(i).cellValue)
            tempDictionary.Add(key, value)
        Next

        Return tempDictionary

    End Function

    ''' <summary>
    ''' Serialises the delimited id string with JsonSettings.DefaultOptions and dispatches it as the
    ''' payload of a ScheduledTask for the day-book importer module.
    ''' </summary>
    Private Shared Sub saveValidatedDaybookRows(ByVal files As String)

        Dim m As New ScheduledTask(StringTable.GetString(-54319130), JsonConvert.SerializeObject(files, JsonSettings.DefaultOptions),
            ModuleNameHelper.ModuleKind.WELLATIA_DAYBOOK_IMPORTER)

        m.Dispatch(True, 0)

    End Sub

    ''' <summary>
    ''' details must hold at least two separator-delimited parts, because parts(1) is read as the
    ''' output folder; PostDocuments puts the archive folder there. The file name is the last path
    ''' segment of _exportDirectory plus a StringTable piece and the current time, with any
    ''' extension removed, made unique within that folder. The file is created only when there are
    ''' more than three parts, that is, at least one record id.
    ''' </summary>
    Friend Shared Sub ExportDetailLines(ByVal details As String)
        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54430881) & details & StringTable.GetString(-54301379), 17513, 0, 0)

        Dim parts As String() = Split(details, StringTable.GetString(-54370969))
        Dim fileNamePart As String = _exportDirectory & StringTable.GetString(-54301985) & Date.Now.ToString(StringTable.GetString(-54430905))
        Dim exportFolder As String = parts(1)
        fileNamePart = IO.Path.GetFileName(fileNamePart)
        fileNamePart = IO.Path.ChangeExtension(fileNamePart, Nothing)

        Dim outputFile As String = GetUniqueFileName(IO.Path.Combine(exportFolder, fileNamePart & StringTable.GetString(-54309938)))

        If parts.Length > 3 Then

            Using swOutput As New IO.StreamWriter(outputFile)

                Dim line As String = StringTable.GetString(-54430815)
                swOutput.WriteLine(line)

                ' Each id from index 3 onward is queried separately. Every result row becomes one
                ' line: the id followed by eight cleaned column values, joined by the same
                ' separator used in details.
                For i As Integer = 3 To parts.Length - 1
                    Dim recordIds As New List(Of String) From {parts(i)}

                    For Each recordId As String In recordIds
                        Dim sql As String = StringTable.GetString(-54431214)
                        Dim params As New List(Of Object) From {recordId}
                        Dim table As DataTable = Globals.Gateway.ExecuteQuery(sql, params, 0)

                        For Each row As DataRow In table.Rows
                            line = recordId & StringTable.GetString(-54370969) &
                                CleanValue(row(StringTable.GetString(-54434845)).ToString()) & StringTable.GetString(-54370969) &
                                CleanValue(row(StringTable.GetString(-54434873)).ToString()) & StringTable.GetString(-54370969) &
                                CleanValue(row(StringTable.GetString(-54434862)).ToString()) & StringTable.GetString(-54370969) &
                                CleanValue(row(StringTable.GetString(-54431361)).ToString()) & StringTable.GetString(-54370969) &
                                CleanValue(row(StringTable.GetString(-54431389)).ToString()) & StringTable.GetString(-54370969) &
                                CleanValue(row(StringTable.GetString(-54431408)).ToString()) & StringTable.GetString(-54370969) &
                                CleanValue(row(StringTable.GetString(-54431418)).ToString()) & StringTable.GetString(-54370969) &
                                CleanValue(row(StringTable.GetString(-54431316)).ToString())
                            swOutput.WriteLine(line)
                        Next
                    Next
                Next

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing, or for a value whose trimmed form equals this
    ''' StringTable entry. Otherwise the value is returned untrimmed.
    ''' </summary>
    Private Shared Function CleanValue(ByVal value As String) As String
        Dim result As String = String.Empty

        If value IsNot Nothing AndAlso value.Trim() <> StringTable.GetString(-54385856) Then
            result = value
        End If

        Return result
    End Function

    ''' <summary>
    ''' Writes a header line and then every entry of _outputLines to a file named after the source
    ''' file's base name, made unique within destinationFolder, and then passes that file on for
    ''' failure mail. Nothing is written or mailed when _outputLines is empty.
    ''' </summary>
    Private Sub saveAcceptedDataFiles(ByVal sourceFile As String,
                                      ByVal destinationFolder As String)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54431339), 17514, 0, 0)

        sourceFile = IO.Path.GetFileName(sourceFile)
        sourceFile = IO.Path.ChangeExtension(sourceFile, Nothing)
        sourceFile &= StringTable.GetString(-54309938)

        Dim destinationFile As String = IO.Path.Combine(destinationFolder, sourceFile)
        destinationFile = GetUniqueFileName(destinationFile)

        If _outputLines.Count > 0 Then

            Using swSourceData As New IO.StreamWriter(destinationFile)

                swSourceData.WriteLine(StringTable.GetString(-54431247))

                For Each item As String In _outputLines
                    swSourceData.WriteLine(item)
                Next

            End Using

            sendFailsmailIfEnabledFail(destinationFile)

        End If

    End Sub

    ''' <summary>
    ''' Queues one mail with the file attached, but only when the enabling setting is True and the
    ''' file exists; the recipient comes from settings. The non-short-circuit And evaluates
    ''' File.Exists even when the setting is False. A failure to queue is logged and followed by
    ''' Settings.updateSettings(Nothing), and StartSending(0) runs either way.
    ''' </summary>
    Private Shared Sub sendFailsmailIfEnabledFail(ByVal attachmentFile As String)

        EventLogWriter.WriteLog(EventLogWriter.LogLevel.Information, StringTable.GetString(-54431269), 17515, 0, 0)

        If AdvantageCommonCode.Settings.getBooleanValue(StringTable.GetString(-54431689)) And IO.File.Exists(attachmentFile) Then
            Dim body As New System.Text.StringBuilder(StringTable.GetString(-54431727))
            Dim recipient As String = AdvantageCommonCode.Settings.getValue(StringTable.GetString(-54431678))
            Dim attachments As New List(Of String)

            If IO.File.Exists(attachmentFile) Then
                attachments.Add(attachmentFile)
            End If

            If attachments.Count > 0 Then
                Try
                    EmailDispatcher.QueueEmail(StringTable.GetString(-54431577), recipient, New List(Of String) From {recipient},
                                               String.Empty, String.Empty, New List(Of String),
                                               StringTable.GetString(-54431577), body.ToString(), String.Empty, 0, attachments, False)
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.Verbose, StringTable.GetString(-54431614) & recipient, 37608, 2, 0)
                Catch x As Exception
                    EventLogWriter.WriteLog(EventLogWriter.LogLevel.[Error], StringTable.GetString(-54384531) & recipient & StringTable.GetString(-54384576) & x.ToString(), 37609, 2, 0)
                    AdvantageCommonCode.Settings.updateSettings(Nothing)
                End Try

                EmailDispatcher.StartSending(0)
            End If
        End If

    End Sub

    ''' <summary>
    ''' A Nothing list does nothing. For each id, the type query must return a row and the matching
    ''' purchase order or invoice record must exist; otherwise the id is skipped. Only documents
    ''' with a POSTED_CODE above 0 or a non-empty order number are updated and exported.
    ''' </summary>
    Friend Shared Sub PostDocuments(ByVal documentIds As List(Of Integer))
        Dim document As LedgerDocumentFunctions.LedgerDocument
        Dim idList As String
        Dim sql As String
        Dim params As List(Of Object)
        Dim table As DataTable
        Dim orderNumber As String
        Dim documentType As String
        Dim exportName As String

        If documentIds IsNot Nothing Then
            For Each documentId As Integer In documentIds
                sql = StringTable.GetString(-54431530)
                params = New List(Of Object) From {documentId, 0}
                table = Globals.Gateway.ExecuteQuery(sql, params, 0)

                If table.Rows.Count > 0 Then
                    documentType = table.Rows(0)(StringTable.GetString(-54440188)).ToString()

                    ' IndexOf returns -1 for an unknown type, which falls through to the invoice
                    ' branch.
                    If _documentTypeCodes.IndexOf(documentType) = 2 Then
                        document = Globals.Database.GetRecord(Of PurchaseOrderFunctions.PurchaseOrder)(StringTable.GetString(-54310881), CStr(documentId))
                        If document Is Nothing Then
                            Continue For
                        End If
                        orderNumber = document.SUPP_ORDER_NUMBER
                    Else
                        document = Globals.Database.GetRecord(Of SalesInvoiceFunctions.Invoice)(StringTable.GetString(-54385316), CStr(documentId))
                        If document Is Nothing Then
                            Continue For
                        End If
                        orderNumber = document.CUST_ORDER_NUMBER
                    End If

                    If document.POSTED_CODE > 0 Or orderNumber <> String.Empty Then
                        sql = StringTable.GetString(-54440078)
                        params = New List(Of Object) From {document.POSTED_CODE, orderNumber, documentId}
                        ' The update receives the posted code, order number and id in that order.
                        ' The detail query below receives the document id three times.
                        Globals.Gateway.ExecuteBatch(sql, params, 0, False)

                        sql = StringTable.GetString(-54440018)
                        params = New List(Of Object) From {documentId, documentId, documentId}
                        table = Globals.Gateway.ExecuteQuery(sql, params, 0)

                        exportName = _exportDirectory & StringTable.GetString(-54301985) & Date.Now.ToString(StringTable.GetString(-54430905))
                        idList = String.Empty

                        For Each detailRow As Object In table.Rows
                            idList = idList & detailRow(StringTable.GetString(-54439999)).ToString() & StringTable.GetString(-54370969)
                        Next

                        If idList <> String.Empty Then
                            ' Substring drops the final character, trimming the separator appended
                            ' after the last detail id.
                            idList = idList.Substring(0, idList.Length - 1)
                            ' The argument follows the layout ExportDetailLines reads: export
                            ' name, archive folder, error folder, then the ids from index 3
                            ' onward.
                            ExportDetailLines(exportName & StringTable.GetString(-54370969) & DaybookImportWatcher.GetArchiveFolder() & StringTable.GetString(-54370969) & DaybookImportWatcher.GetErrorFolder() & StringTable.GetString(-54370969) & idList)
                        End If
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Strips the extension, then tries counters 1, 2, 3 and so on, padded to three digits, until
    ''' no file with that numbered name exists. For example, if the 001 and 002 names exist, the 003
    ''' name is returned. Past 999 the counter is written with four digits, because PadLeft never
    ''' truncates. The name is only checked here, not created.
    ''' </summary>
    Private Shared Function GetUniqueFileName(ByVal filePath As String) As String
        Dim counter As Integer = 1

        filePath = IO.Path.ChangeExtension(filePath, Nothing)

        While IO.File.Exists(filePath & StringTable.GetString(-54440397) & counter.ToString().PadLeft(3, "0"c) & StringTable.GetString(-54309938))
            counter += 1
        End While

        filePath = filePath & StringTable.GetString(-54440397) & counter.ToString().PadLeft(3, "0"c) & StringTable.GetString(-54309938)

        Return filePath
    End Function

End Class
